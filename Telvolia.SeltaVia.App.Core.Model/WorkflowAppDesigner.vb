' Extends the base workflow app with what an editor needs: change events, a byte-size label,
' save/publish gating, resource lookups and a validation pass over every form control. Page and
' mapping collection events feed back into the object, so adding a page wires its group and
' field-name events, and any page change sets HasUnsavedChanges and re-runs
' ControlInputFieldNameChanged. That method marks duplicate input field names and condition
' sources that name no existing field. GetAppJson and SetAppJson round-trip the app through
' Newtonsoft.Json with one shared converter set. SetAppJson clears the collections before
' populating them in place.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Models
Imports DalnoFen.Models.Pris
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model.Resources

Public Class WorkflowAppDesigner
    Inherits WorkflowApp
    Public Event PagesChanged()
    Public Event GroupsChanged()
    Public Event ElementsInGroupChanged(group_id As String)

    Private _size As Long
    Public Property Size As Long
        Get
            Return _size
        End Get
        Set(value As Long)
            ' Only a real change notifies. SizeString is notified too because it is derived from
            ' Size and has no setter of its own. Size never touches HasUnsavedChanges.
            If _size <> value Then
                _size = value

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Size)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(SizeString)))
            End If
        End Set
    End Property
    Public ReadOnly Property SizeString As String
        Get
            If Size = 0 Then
                Return "0 B"
            Else
                Dim sizes As String() = {"B", "KB", "MB", "GB", "TB", "PB"}
                ' The order is the integer part of the base-1024 log. For example, 1536 gives log
                ' 1.058, so the order is 1 and the unit is "KB"; 500 gives order 0, which is "B".
                Dim order As Integer = Convert.ToInt32(Math.Floor(Math.Log(Size, 1024)))
                Dim num As Double = Size / Math.Pow(1024, order)

                ' Continuing the example, 1536 / 1024 = 1.5 rounds to "1.5 KB". ToString uses the
                ' current culture, so the decimal separator can differ.
                Return Math.Round(num, 1).ToString() & " " & sizes(order)
            End If
        End Get
    End Property

    Private _default_report As Boolean = False
    Public Property DefaultReportEnabled As Boolean
        Get
            Return _default_report
        End Get
        Set(value As Boolean)
            ' Unlike Size, this flag counts as an edit, so an actual change marks the app unsaved.
            If _default_report <> value Then
                _default_report = value
                HasUnsavedChanges = True

                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(DefaultReportEnabled)))
            End If
        End Set
    End Property

    Private WithEvents _reports As ObservableCollection(Of Report) = New ObservableCollection(Of Report)
    Public Property Reports As ObservableCollection(Of Report)
        Get
            Return _reports
        End Get
        Set(value As ObservableCollection(Of Report))
            ' Replacing the collection notifies listeners but does not mark the app unsaved.
            _reports = value
            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Reports)))
        End Set
    End Property

    Public ReadOnly Property AppIcon As Byte()
        Get
            ' Both lookups find the first resource with a fixed key, which are the keys the
            ' constructor seeds. Neither property raises its own change notification, so callers
            ' use UpdateResourceBindings after changing Resources.
            If Not Resources.Any Then Return Nothing
            Dim r = Resources.Where(Function(f) f.Key = "Resource.Icon").FirstOrDefault
            If r Is Nothing Then Return Nothing
            Return r.Value
        End Get
    End Property
    Public ReadOnly Property AppLogo As Byte()
        Get
            If Not Resources.Any Then Return Nothing
            Dim r = Resources.Where(Function(f) f.Key = "Resource.Logo").FirstOrDefault
            If r Is Nothing Then Return Nothing
            Return r.Value
        End Get
    End Property

    Public ReadOnly Property TypeName As String
        Get
            ' Maps each known predefined design to a display label. Any other value falls back to
            ' the enum member name.
            Select Case Layout.PredefinedDesign
                Case Design.standard
                    Return "Standardsicht"
                Case Design.Grouped
                    Return "Gruppensicht"
                Case Design.Profi
                    Return "Profisicht"
                Case Else
                    Return Layout.PredefinedDesign.ToString
            End Select
        End Get
    End Property
    Public ReadOnly Property TypeNameHeader As String
        Get
            Dim s = TypeName
            ' Wraps the label for headings, for example "(Profisicht)". It returns an empty string
            ' when the label is blank.
            If Not String.IsNullOrWhiteSpace(s) Then Return "(" & s & ")"
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property CanSave As Boolean
        Get
            ' The standard design can be saved with a name and pending changes alone. Every other
            ' design also needs at least one page.
            If Layout.PredefinedDesign = Design.standard Then
                Return Not String.IsNullOrWhiteSpace(MyBase.Name) AndAlso HasUnsavedChanges
            Else
                Return Not String.IsNullOrWhiteSpace(MyBase.Name) AndAlso Pages.Any AndAlso HasUnsavedChanges
            End If
        End Get
    End Property
    Public ReadOnly Property CanDelete As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property CanPublish As Boolean
        Get
            ' Publishing needs a name and an Id that is set and not Guid.Empty. It does not depend
            ' on pending changes.
            Return Not String.IsNullOrWhiteSpace(MyBase.Name) AndAlso MyBase.Id.HasValue AndAlso MyBase.Id <> Guid.Empty
        End Get
    End Property

    Private WithEvents _mappings As ObservableCollection(Of Mapping) = New ObservableCollection(Of Mapping)
    Public Property Mappings As ObservableCollection(Of Mapping)
        Get
            Return _mappings
        End Get
        Set(value As ObservableCollection(Of Mapping))
            ' Because _mappings is WithEvents, assigning it moves the Handles subscription of
            ' _mappings_CollectionChanged to the new collection.
            _mappings = value
            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Mappings)))
            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MappingsStatus)))

            ' Items already in the new collection never raise Add, so their IsEnabled listeners
            ' are attached here. Items added later are wired in _mappings_CollectionChanged.
            If value IsNot Nothing AndAlso value.Any Then
                For Each m In value
                    AddHandler m.PropertyChanged, Sub(sender As Object, e As PropertyChangedEventArgs)
                                                      If e.PropertyName = NameOf(IMapping.IsEnabled) Then OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MappingsStatus)))
                                                  End Sub
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Counts disabled mappings. With 3 mappings and 1 disabled the result is PARTIAL; with all 3
    ''' disabled it is TOTAL. It returns NONE both when none are disabled and when the list is empty
    ''' or Nothing.
    ''' </summary>
    Public ReadOnly Property MappingsStatus As MappingStatusEnum
        Get
            If Mappings Is Nothing OrElse Not Mappings.Any Then Return MappingStatusEnum.NONE
            If Mappings.Where(Function(f) f.IsEnabled = False).Count = Mappings.Count Then Return MappingStatusEnum.TOTAL
            If Mappings.Where(Function(f) f.IsEnabled = False).Any Then Return MappingStatusEnum.PARTIAL
            Return MappingStatusEnum.NONE
        End Get
    End Property

    Public Sub New()
        ' The parameterless form seeds no default icon or logo resources.
        MyClass.New(False, True)
    End Sub
    Public Sub New(create_resources As Boolean)
        MyClass.New(create_resources, True)
    End Sub
    Public Sub New(create_resources As Boolean, create_gfx As Boolean)
        MyBase.New()

        ' The casts require the base class to back Pages and Resources with ObservableCollection
        ' instances; otherwise CType throws. The handlers are attached before the default
        ' resources are added.
        AddHandler CType(Pages, ObservableCollection(Of IPage)).CollectionChanged, AddressOf _pages_CollectionChanged
        AddHandler CType(Resources, ObservableCollection(Of IResource)).CollectionChanged, AddressOf _resources_CollectionChanged

        If create_resources Then
            Resources.Add(New ResourceJson() With {.FileFormat = FileFormatEnum.BINARY.ToString, .Key = "Resource.Icon", .Value = GetDefaultIcon()})
            Resources.Add(New ResourceJson() With {.FileFormat = FileFormatEnum.BINARY.ToString, .Key = "Resource.Logo", .Value = GetDefaultLogo()})
        End If

        ' Every instance starts with a fresh Layout, so TypeName and CanSave can read
        ' Layout.PredefinedDesign without a null check.
        Layout = New DalnoFen.Models.BriteNex.Layout

        RaiseEvent PagesChanged()
    End Sub

    Public Sub ResetUnsavedChanges()
        HasUnsavedChanges = False
    End Sub

    ''' <summary>
    ''' Any page collection change, including the Reset raised by Pages.Clear, ends by setting
    ''' HasUnsavedChanges. This is why SetAppJson offers reset_changes.
    ''' </summary>
    Private Sub _pages_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent PagesChanged()

        ' Only the first item of an Add event is wired, and it must be a PageDesigner or the cast
        ' throws. Collection.Add raises one event per item, so each page added that way gets its
        ' own handlers.
        If e.Action = NotifyCollectionChangedAction.Add Then
            'recurs collectionChange from Formcontrol
            AddHandler CType(e.NewItems.Item(0), PageDesigner).GroupsChanged, Sub(deep As Boolean)
                                                                                  ' A group change on a page counts as an edit and
                                                                                  ' re-runs the whole validation pass. GroupsChanged
                                                                                  ' is raised further up only when the page reports a
                                                                                  ' deep change.
                                                                                  HasUnsavedChanges = True
                                                                                  ControlInputFieldNameChanged(Nothing)

                                                                                  If deep Then RaiseEvent GroupsChanged()
                                                                              End Sub

            AddHandler CType(e.NewItems.Item(0), PageDesigner).ControlInputFieldNameChanged, AddressOf ControlInputFieldNameChanged
        End If

        HasUnsavedChanges = True
    End Sub
    Private Sub _resources_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    End Sub

    Public Sub ControlInputFieldNameChanged(element As IFormControl)
        ' The element argument is not consulted; the pass always rebuilds its state from every
        ' control on every page.
        If Pages Is Nothing OrElse Not Pages.Any Then Return

        ' dic groups controls by trimmed, lower-cased name to find duplicates. list keeps the raw
        ' names and is what condition sources are matched against. So " Name" and "name" count as
        ' duplicates, while a source "name" is invalid if only "Name" exists.
        Dim dic As New Dictionary(Of String, List(Of FormControlDesigner))
        Dim list As New List(Of String)
        For Each p In Pages
            For Each c In p.Content
                For Each fc As FormControlDesigner In c.FormControls
                    ' A control without a name drops all its flags and is skipped. The children of
                    ' an unnamed Repeat control are not visited at all.
                    If String.IsNullOrWhiteSpace(fc.InputFieldName) Then
                        fc.HasDuplicateInputFieldName = False
                        fc.HasInvalidVisibilityCondition = False
                        fc.HasInvalidReportVisibilityCondition = False
                        fc.HasInvalidReportItemVisibilityCondition = False
                        Continue For
                    End If

                    If Not dic.ContainsKey(fc.InputFieldName.Trim.ToLower) Then
                        dic.Add(fc.InputFieldName.Trim.ToLower, New List(Of FormControlDesigner))
                    End If

                    dic.Item(fc.InputFieldName.Trim.ToLower).Add(fc)
                    If Not list.Contains(fc.InputFieldName) Then list.Add(fc.InputFieldName)

                    ' Children of a Repeat control join the same name pool, but only one level
                    ' deep. A child without a name only has its duplicate flag cleared.
                    If fc.Type = FormControlType.Repeat Then
                        For Each f2 As FormControlDesigner In fc.FormControls
                            f2.HasDuplicateInputFieldName = False

                            If String.IsNullOrWhiteSpace(f2.InputFieldName) Then Continue For

                            If Not dic.ContainsKey(f2.InputFieldName.Trim.ToLower) Then
                                dic.Add(f2.InputFieldName.Trim.ToLower, New List(Of FormControlDesigner))
                            End If

                            dic.Item(f2.InputFieldName.Trim.ToLower).Add(f2)
                            If Not list.Contains(f2.InputFieldName) Then list.Add(f2.InputFieldName)
                        Next
                    End If
                Next
            Next
        Next

        For Each kvp In dic
            ' A key holding two or more controls marks all of them as duplicates. A single control
            ' has the flag cleared, which undoes marks from an earlier pass.
            If kvp.Value.Count > 1 Then
                For Each v In kvp.Value
                    v.HasDuplicateInputFieldName = True
                Next
            Else
                For Each v In kvp.Value
                    v.HasDuplicateInputFieldName = False
                Next
            End If

            'VisibilityCondition
            For Each v In kvp.Value.Where(Function(f) Not f.VisibilityCondition Is Nothing AndAlso f.VisibilityCondition.Conditions.Any)
                ' Conditions are scanned in order, and the scan stops at the first one with a
                ' blank source or a source missing from list. The flag therefore ends true if any
                ' condition is bad, and false only after all of them pass. The two report variants
                ' below follow the same rule.
                For Each c In v.VisibilityCondition.Conditions
                    If String.IsNullOrWhiteSpace(c.Source) Then
                        v.HasInvalidVisibilityCondition = True
                        Exit For
                    Else
                        v.HasInvalidVisibilityCondition = Not list.Contains(c.Source)
                        If v.HasInvalidVisibilityCondition Then Exit For
                    End If
                Next
            Next

            'ReportVisibilityCondition
            For Each v In kvp.Value.Where(Function(f) Not f.ReportVisibilityCondition Is Nothing AndAlso f.ReportVisibilityCondition.Conditions.Any)
                For Each c In v.ReportVisibilityCondition.Conditions
                    If String.IsNullOrWhiteSpace(c.Source) Then
                        v.HasInvalidReportVisibilityCondition = True
                        Exit For
                    Else
                        v.HasInvalidReportVisibilityCondition = Not list.Contains(c.Source)
                        If v.HasInvalidReportVisibilityCondition Then Exit For
                    End If
                Next
            Next

            'ReportItemVisibilityCondition
            For Each v In kvp.Value.Where(Function(f) Not f.ReportItemVisibilityCondition Is Nothing AndAlso f.ReportItemVisibilityCondition.Conditions.Any)
                For Each c In v.ReportItemVisibilityCondition.Conditions
                    If String.IsNullOrWhiteSpace(c.Source) Then
                        v.HasInvalidReportItemVisibilityCondition = True
                        Exit For
                    Else
                        v.HasInvalidReportItemVisibilityCondition = Not list.Contains(c.Source)
                        If v.HasInvalidReportItemVisibilityCondition Then Exit For
                    End If
                Next
            Next

            'VisibilityCondition
            For Each v In kvp.Value.Where(Function(f) f.VisibilityCondition Is Nothing OrElse Not f.VisibilityCondition.Conditions.Any)
                v.HasInvalidVisibilityCondition = False
            Next

            'ReportVisibilityCondition
            For Each v In kvp.Value.Where(Function(f) f.ReportVisibilityCondition Is Nothing OrElse Not f.ReportVisibilityCondition.Conditions.Any)
                v.HasInvalidReportVisibilityCondition = False
            Next

            'ReportItemVisibilityCondition
            For Each v In kvp.Value.Where(Function(f) f.ReportItemVisibilityCondition Is Nothing OrElse Not f.ReportItemVisibilityCondition.Conditions.Any)
                v.HasInvalidReportItemVisibilityCondition = False
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lets bindings re-read AppLogo and AppIcon after Resources changed, since those getters raise
    ''' nothing themselves and the resources handler is empty.
    ''' </summary>
    Public Sub UpdateResourceBindings()
        OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AppLogo)))
        OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AppIcon)))
    End Sub

    Public Function Clone() As WorkflowAppDesigner
        ' MemberwiseClone makes a shallow copy, so the clone shares the Pages, Resources,
        ' Mappings, Reports and Layout objects with the original.
        Return MyClass.MemberwiseClone
    End Function

    Private Sub _mappings_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _mappings.CollectionChanged
        OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Mappings)))
        OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MappingsStatus)))

        ' Only the first item of an Add event gets an IsEnabled listener, and it must implement
        ' IMapping or the cast throws.
        If e.Action = NotifyCollectionChangedAction.Add Then
            AddHandler CType(e.NewItems.Item(0), IMapping).PropertyChanged, Sub(mapping As Object, args As PropertyChangedEventArgs)
                                                                                If args.PropertyName = NameOf(IMapping.IsEnabled) Then OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MappingsStatus)))
                                                                            End Sub
        End If
    End Sub

    ''' <summary>
    ''' Key of the app handed on with SetAppJson. The portal contract has no such field, so it is
    ''' not part of the JSON.
    ''' </summary>
    Public Property PublicKey As String

    ''' <summary>
    ''' The app as JSON, as SetAppJson reads it back.
    ''' </summary>
    Public Function GetAppJson() As String
        ' The same settings are used by SetAppJson. Null members are left out, and reference loops
        ' are skipped instead of throwing.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, AppJsonSettings())
    End Function

    ''' <summary>
    ''' Replaces the pages, resources and settings of this app with those of the JSON in place, so
    ''' views bound to this object show the other copy. The given timestamps and key win over the
    ''' JSON's.
    ''' </summary>
    Public Sub SetAppJson(json As String, reset_changes As Boolean, modified_at As DateTimeOffset, public_key As String, created_at As DateTimeOffset)
        ' PopulateObject fills existing collections rather than replacing them. Without clearing
        ' first, the JSON's pages and resources would be appended to the current ones.
        Pages.Clear()
        Resources.Clear()
        Newtonsoft.Json.JsonConvert.PopulateObject(json, Me, AppJsonSettings())
        ' These are assigned after PopulateObject, so they override any values it read. The Clear
        ' calls above already set HasUnsavedChanges through the pages handler.
        ModifiedAt = modified_at
        CreatedAt = created_at
        PublicKey = public_key
        If reset_changes Then ResetUnsavedChanges()
    End Sub

    Private Shared Function AppJsonSettings() As Newtonsoft.Json.JsonSerializerSettings
        ' Each call builds fresh settings. With NullValueHandling.Ignore, a null in the JSON
        ' leaves the current property value in place when populating. The converters let
        ' Newtonsoft.Json handle the DalnoFen models.
        Dim settings As New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore, .ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore}
        For Each converter As Newtonsoft.Json.JsonConverter In {New DalnoFenPageConverter(), New DalnoFenFormControlConverter(), New DalnoFenValueConverter(), New DalnoFenResourceConverter(),
                                                               New DalnoFenLayoutConverter(), New DalnoFenTextStyleConverter(), New DalnoFenVisibilityConditionConverter(), New DalnoFenConditionConverter(), New DalnoFenDataBindingConverter()}
            settings.Converters.Add(converter)
        Next
        Return settings
    End Function

    ''' <summary>
    ''' Recomputes the designer's checks of all controls (duplicate field names, condition sources).
    ''' </summary>
    Public Sub Compile()
        ' Runs the full validation pass. The pass ignores its argument, so Nothing is passed.
        ControlInputFieldNameChanged(Nothing)
    End Sub

    Public Sub OnAppSelected()

    End Sub
End Class
