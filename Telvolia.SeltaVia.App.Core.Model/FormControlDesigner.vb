Imports System.Collections.Specialized
Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports Newtonsoft.Json

''' <summary>
''' A form control as the designer edits it: the serialized model of
''' DalnoFen.Models.BriteNex.FormControl plus the palette texts and the switches of the property
''' editor, which are not serialized. ControlChanged reports an edit of this control or of a child
''' (deep when children were added or removed); InputFieldNameChanged names the control whose
''' field name changed.
''' </summary>
Public Class FormControlDesigner
    Inherits DalnoFen.Models.BriteNex.FormControl

    Public Event ControlChanged(deep As Boolean)
    Public Event InputFieldNameChanged(element As IFormControl)

    ''' <summary>
    ''' Designer state computed from the app; a change of these is no edit of the control.
    ''' </summary>
    Private Shared ReadOnly StateProperties As New HashSet(Of String) From {
        NameOf(HasDuplicateInputFieldName), NameOf(HasInvalidVisibilityCondition), NameOf(HasInvalidReportVisibilityCondition),
        NameOf(HasInvalidReportItemVisibilityCondition), NameOf(IsMapped), NameOf(MissingOptionsWarning), NameOf(Targets),
        NameOf(IsVisible), NameOf(ResultValue), NameOf(ModifiedAt), NameOf(IsEnabled)}

    Public Sub New()
        MyBase.New()
        AddHandler PropertyChanged, AddressOf Me_PropertyChanged
        AddHandler CType(FormControls, INotifyCollectionChanged).CollectionChanged, AddressOf FormControls_CollectionChanged
        AddHandler CType(Values, INotifyCollectionChanged).CollectionChanged, AddressOf Values_CollectionChanged
    End Sub

#Region "Palette and property editor"
    Public Property Header As String
    ''' <summary>
    ''' Key of the palette icon.
    ''' </summary>
    Public Property SetImage As String
    Public Property ShowMinMax As Boolean
    Public Property ShowRequired As Boolean
    Public Property ShowStyling As Boolean
    Public Property ShowOptions As Boolean
    Public Property ShowContentStyling As Boolean
    Public Property ShowTimeStamp As Boolean = True
    Public Property ShowReadOnly As Boolean = True
    Public Property ShowReport As Boolean = True
    Public Property UseInPlaceHolder As Boolean = True
    Public Property CanDataSet As Boolean
    ''' <summary>
    ''' Set while the control's name box in the designer has the focus; the name is checked for
    ''' uniqueness when it loses it.
    ''' </summary>
    Public Property Focus As Boolean

    Private _is_enabled As Boolean = True
    ''' <summary>
    ''' Whether the palette entry can be added to the app in its current design.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return _is_enabled
        End Get
        Set(value As Boolean)
            SetProperty(_is_enabled, value)
        End Set
    End Property

    Private _show_content As Boolean
    Public Property ShowContent As Boolean
        Get
            Return _show_content
        End Get
        Set(value As Boolean)
            SetProperty(_show_content, value)
        End Set
    End Property

    ''' <summary>
    ''' The text shown in the designer for the control: its label, or the header when it has none.
    ''' </summary>
    Public ReadOnly Property HeaderTitle As String
        Get
            If Not String.IsNullOrWhiteSpace(Label) Then Return Label
            Return Header
        End Get
    End Property

    ''' <summary>
    ''' Icons of the copy and delete buttons of the element rows.
    ''' </summary>
    Public ReadOnly Property CopyIcon As String = "pack://application:,,,/Telvolia.App.Core.UI;component/Images/copy_16x16.png"
    Public ReadOnly Property DeleteIcon As String = "pack://application:,,,/Telvolia.App.Core.UI;component/Images/delete_16x16.png"

    ''' <summary>
    ''' The page whose Content holds this control; set by PageDesigner.
    ''' </summary>
    Public Property SelectedPage As PageDesigner

    ''' <summary>
    ''' The preset value edited in the designer; it is written to JSON as the default value.
    ''' </summary>
    Private _content As String = ""
    Public Property Content As String
        Get
            Return _content
        End Get
        Set(value As String)
            SetProperty(_content, value)
        End Set
    End Property
#End Region

#Region "Checks of the designed app"
    Private _has_duplicate_name As Boolean
    Public Property HasDuplicateInputFieldName As Boolean
        Get
            Return _has_duplicate_name
        End Get
        Set(value As Boolean)
            SetProperty(_has_duplicate_name, value)
        End Set
    End Property

    Private _has_invalid_condition As Boolean
    Public Property HasInvalidVisibilityCondition As Boolean
        Get
            Return _has_invalid_condition
        End Get
        Set(value As Boolean)
            SetProperty(_has_invalid_condition, value)
        End Set
    End Property

    Private _has_invalid_report_condition As Boolean
    Public Property HasInvalidReportVisibilityCondition As Boolean
        Get
            Return _has_invalid_report_condition
        End Get
        Set(value As Boolean)
            SetProperty(_has_invalid_report_condition, value)
        End Set
    End Property

    Private _has_invalid_report_item_condition As Boolean
    Public Property HasInvalidReportItemVisibilityCondition As Boolean
        Get
            Return _has_invalid_report_item_condition
        End Get
        Set(value As Boolean)
            SetProperty(_has_invalid_report_item_condition, value)
        End Set
    End Property

    Private _is_mapped As Boolean
    Public Property IsMapped As Boolean
        Get
            Return _is_mapped
        End Get
        Set(value As Boolean)
            SetProperty(_is_mapped, value)
        End Set
    End Property

    ''' <summary>
    ''' Empty unless the control offers options and has neither an option nor a data list.
    ''' </summary>
    Public ReadOnly Property MissingOptionsWarning As String
        Get
            If ShowOptions AndAlso Not DataListId.HasValue AndAlso Not Values.Any() Then Return "Es ist keine Option angelegt."
            Return String.Empty
        End Get
    End Property
#End Region

#Region "Targets"
    ''' <summary>
    ''' Controls this one can jump to or name in a placeholder, keyed by control id; filled by
    ''' SetTargets.
    ''' </summary>
    Public Property Targets As New Dictionary(Of String, Target)

    ''' <summary>
    ''' Fills Targets with the named controls inside repeat, or without a repeat with the named
    ''' controls of all pages. exclude_self leaves this control out, input_fields_only keeps only
    ''' input fields.
    ''' </summary>
    Public Sub SetTargets(app As WorkflowAppDesigner, exclude_self As Boolean, repeat As FormControlDesigner, input_fields_only As Boolean)
        Dim controls As New List(Of IFormControl)
        If repeat IsNot Nothing Then
            controls.AddRange(repeat.FormControls)
        ElseIf app IsNot Nothing Then
            For Each p In app.Pages
                For Each c In p.Content
                    controls.AddRange(c.FormControls)
                Next
            Next
        End If

        Dim result As New Dictionary(Of String, Target)
        For Each fc In controls
            If String.IsNullOrWhiteSpace(fc.InputFieldName) OrElse Not fc.Id.HasValue Then Continue For
            If exclude_self AndAlso fc Is Me Then Continue For
            If input_fields_only AndAlso Not fc.IsInputField Then Continue For
            Dim use_in_placeholder = Not TypeOf fc Is FormControlDesigner OrElse CType(fc, FormControlDesigner).UseInPlaceHolder
            result(fc.Id.Value.ToString()) = New Target With {.Id = fc.Id.Value.ToString(), .Name = fc.InputFieldName, .UseInPlaceHolder = use_in_placeholder}
        Next
        Targets = result
        Changed(NameOf(Targets))
    End Sub

    ''' <summary>
    ''' The control whose FormControls hold element: its repeat, or else the group of its page.
    ''' Nothing when element is not in the app.
    ''' </summary>
    Public Function GetRepeatControlForElement(app As WorkflowAppDesigner, element As IFormControl) As FormControlDesigner
        For Each p In app.Pages
            For Each c In p.Content
                For Each fc In c.FormControls
                    If fc.FormControls.Contains(element) Then Return CType(fc, FormControlDesigner)
                Next
                If c.FormControls.Contains(element) Then Return CType(c, FormControlDesigner)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when this control sits in a repeat; with self_counts also when it is a repeat itself.
    ''' </summary>
    Public Function IsControlInsideRepeat(pages As IList(Of IPage), self_counts As Boolean) As Boolean
        If self_counts AndAlso Type = FormControlType.Repeat Then Return True
        For Each p In pages
            For Each c In p.Content
                For Each fc In c.FormControls
                    If fc.Type = FormControlType.Repeat AndAlso fc.FormControls.Contains(Me) Then Return True
                Next
            Next
        Next
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Input field names are made of letters, digits and underscores; spaces become underscores and
    ''' every other character is dropped.
    ''' </summary>
    Public Function ClearText(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        Dim sb As New Text.StringBuilder
        For Each ch In text.Trim()
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c Then
                sb.Append(ch)
            ElseIf Char.IsWhiteSpace(ch) Then
                sb.Append("_"c)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Sub Changed(property_name As String)
        OnPropertyChanged(property_name)
    End Sub

    ''' <summary>
    ''' A new control of the same preset with this one's serialized settings (conditions as the
    ''' designer's types), category and preset values (Content, also of its children), under a new
    ''' Id.
    ''' </summary>
    Public Function Clone() As FormControlDesigner
        Dim copy = CType(Activator.CreateInstance(Me.GetType()), FormControlDesigner)
        Dim settings = DesignerJson.CreateSettings()
        JsonConvert.PopulateObject(JsonConvert.SerializeObject(Me, settings), copy, settings)
        copy.Category = Category
        copy.Id = Guid.NewGuid()
        CopyContent(Me, copy)
        Return copy
    End Function

    ''' <summary>
    ''' Content is not written to JSON; the copy and its children, read in order, get it here.
    ''' </summary>
    Private Shared Sub CopyContent(source As IFormControl, copy As IFormControl)
        If TypeOf source Is FormControlDesigner AndAlso TypeOf copy Is FormControlDesigner Then CType(copy, FormControlDesigner).Content = CType(source, FormControlDesigner).Content
        For i = 0 To Math.Min(source.FormControls.Count, copy.FormControls.Count) - 1
            CopyContent(source.FormControls(i), copy.FormControls(i))
        Next
    End Sub

    Private Sub Me_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If StateProperties.Contains(e.PropertyName) Then Return
        Select Case e.PropertyName
            Case NameOf(InputFieldName)
                RaiseEvent InputFieldNameChanged(Me)
            Case NameOf(VisibilityCondition)
                Watch(VisibilityCondition)
            Case NameOf(ReportVisibilityCondition)
                Watch(ReportVisibilityCondition)
            Case NameOf(ReportItemVisibilityCondition)
                Watch(ReportItemVisibilityCondition)
            Case NameOf(ShowOptions), NameOf(DataListId)
                Changed(NameOf(MissingOptionsWarning))
        End Select
        RaiseEvent ControlChanged(False)
    End Sub

    ''' <summary>
    ''' An edit of a condition is an edit of the control.
    ''' </summary>
    Private Sub Watch(condition As IVisibilityCondition)
        If TypeOf condition Is VisibilityCondition Then AddHandler CType(condition, VisibilityCondition).ControlChanged, AddressOf Condition_ControlChanged
    End Sub

    Private Sub Condition_ControlChanged(deep As Boolean)
        RaiseEvent ControlChanged(False)
    End Sub

    Private Sub FormControls_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each child In e.OldItems.OfType(Of FormControlDesigner)()
                RemoveHandler child.ControlChanged, AddressOf Child_ControlChanged
                RemoveHandler child.InputFieldNameChanged, AddressOf Child_InputFieldNameChanged
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each child In e.NewItems.OfType(Of FormControlDesigner)()
                AddHandler child.ControlChanged, AddressOf Child_ControlChanged
                AddHandler child.InputFieldNameChanged, AddressOf Child_InputFieldNameChanged
            Next
        End If
        RaiseEvent ControlChanged(True)
    End Sub

    Private Sub Values_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each v In e.NewItems.OfType(Of INotifyPropertyChanged)()
                AddHandler v.PropertyChanged, AddressOf Value_PropertyChanged
            Next
        End If
        Changed(NameOf(MissingOptionsWarning))
        RaiseEvent ControlChanged(False)
    End Sub

    Private Sub Value_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ControlChanged(False)
    End Sub

    Private Sub Child_ControlChanged(deep As Boolean)
        RaiseEvent ControlChanged(deep)
    End Sub

    Private Sub Child_InputFieldNameChanged(element As IFormControl)
        RaiseEvent InputFieldNameChanged(element)
    End Sub
End Class
