' Collects the name and kind of a new mapping, optionally based on an existing mapping picked as a
' template, and hands the result to its host through CreateMapping. Init must run first: it builds
' a fresh draft Mapping, sets the name rules for the mapping type, and fills MappingTypes and
' MappingTemplates. When the command executes, the host confirms through CheckName that the name
' is free. If a template is selected, its mapping is serialized and read back, then given the
' draft's name, versions, new ids and timestamps, and replaces the draft before CreateMapping is
' raised. IsInError and ErrorBrush flag a blank name, and the button raises Cancel instead.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Services.Pris
Imports DalnoFen.Models.Pris
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Model


Partial Public Class NewMappingControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Cancel()
    Public Event CreateMapping(mapping As Mapping)
    ''' <summary>
    ''' A handler must set ok to True to accept the name; ok starts False, so with no handler
    ''' attached every name is rejected.
    ''' </summary>
    Public Event CheckName(name As String, ByRef ok As Boolean)

#Region "Variablen und Eigenschaften"

    ''' <summary>
    ''' The service is constructed on first use, which happens only when a template mapping is
    ''' cloned in CommandBinding_Executed.
    ''' </summary>
    Private _mapping_service As New Lazy(Of MappingService)
    Private ReadOnly Property MappingService As MappingService
        Get
            Return Me._mapping_service.Value
        End Get
    End Property

    ''' <summary>
    ''' Set by Init to the caller's list; searched by Id when a non-demo template is chosen.
    ''' </summary>
    Private _mappings As List(Of Mapping)
    Private _demo_mappings As List(Of Mapping)
    Private _account As Model.Account = Nothing

    Public Property Account As Model.Account
        Get
            Return Me._account
        End Get
        Set(value As Model.Account)
            Me._account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property

    Private WithEvents _mapping As New Mapping
    Public Property Mapping As Mapping
        Get
            Return Me._mapping
        End Get
        Set(value As Mapping)
            Me._mapping = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Mapping"))
        End Set
    End Property

    Private _mapping_types As New List(Of MappingType)
    Public Property MappingTypes As List(Of MappingType)
        Get
            Return Me._mapping_types
        End Get
        Set(value As List(Of MappingType))
            _mapping_types = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MappingTypes"))
        End Set
    End Property

    Private _mapping_templates As New ObjectModel.ObservableCollection(Of MappingTemplate)
    Public Property MappingTemplates As ObjectModel.ObservableCollection(Of MappingTemplate)
        Get
            Return Me._mapping_templates
        End Get
        Set(value As ObjectModel.ObservableCollection(Of MappingTemplate))
            _mapping_templates = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MappingTemplates"))
        End Set
    End Property

    'fehler -> rot
    Private _is_in_error As Boolean = False
    ''' <summary>
    ''' Red when the name is blank, grey otherwise; a new brush is built on each read.
    ''' </summary>
    Public ReadOnly Property ErrorBrush As Brush
        Get
            If Me.IsInError Then
                Return New SolidColorBrush(Color.FromRgb(255, 0, 0))
            Else
                Return New SolidColorBrush(Color.FromRgb(108, 110, 112))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stores the last result in _is_in_error and raises ErrorBrush's change only when it flips, so
    ''' the brush updates only after something reads this property. Example: the name is cleared, a
    ''' binding reads this, the flag turns True and the brush is re-read as red.
    ''' </summary>
    Public ReadOnly Property IsInError As Boolean
        Get
            Dim is_error As Boolean = False
            Try
                ' If Mapping is Nothing the exception is swallowed and is_error stays False.
                is_error = String.IsNullOrWhiteSpace(Me.Mapping.Name)
            Catch ex As Exception

            Finally
                If Me._is_in_error <> is_error Then
                    Me._is_in_error = is_error
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ErrorBrush"))
                End If
            End Try

            Return is_error

        End Get
    End Property

    Private _app As Model.WorkflowAppDesigner
    Public Property App As Model.WorkflowAppDesigner
        Get
            Return Me._app
        End Get
        Set(value As Model.WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property

#End Region

#Region "Initialisierung"

    ''' <summary>
    ''' The mappings list must not be Nothing, since Any is called on it; app is read only for
    ''' non-DataList mappings.
    ''' </summary>
    Public Sub Init(mappings As List(Of Mapping), ByRef account As Model.Account, ByRef app As Model.WorkflowAppDesigner, mapping_type As DalnoFen.Types.MappingTypes, Optional datalist_name As String = "")

        Me.Account = account

        'Das Mapping wird nur als Vorlage kopiert. Attribute werden damit gesetzt. Id: Ist trotzdem leer 
        'Title: Ist so nicht verwendbar. Entweder muss es ein Admin vorgeben (Translation) oder muss der Benutzer für sein Template eingeben (als Template). Hier wird Unnamed übersetzt.
        'Das ist für die Migration ebenfalls wichtig. Ein Admin-Mapping muss in und für alle Apps gelten, eine App-Vorlage (Access-Mapping) wird als Template benötigt.
        Me.Mapping = New Mapping With {.Name = "Mapping"}
        Me.Mapping.Database = New Database
        Me.Mapping.TaskMapping = New TaskMapping
        Me.Mapping.DataListMapping = New DataListMapping

        Me.Mapping.MappingType = mapping_type

        'Neues Datenlisten-Mapping
        'Es ist nur ein Mapping für die Datenliste zulässig. Der Name muss unbedingt übereinstimmen
        If mapping_type = DalnoFen.Types.MappingTypes.DataList Then
            ' A data list mapping takes its name from datalist_name and locks it, because only one
            ' mapping per data list is allowed and its name must match. XmlVersion and AppVersion
            ' are not copied from app in this branch.
            Me.MappingTypeCheckbox.Visibility = Visibility.Collapsed
            Me.Mapping.Name = datalist_name
            Me.txtMappingName.IsReadOnly = True
        Else
            Me.Mapping.XmlVersion = app.XmlVersion
            Me.Mapping.AppVersion = app.AppVersion
            'Benutzer
            Me.MappingTypeCheckbox.Visibility = Visibility.Visible
            Me.txtMappingName.IsReadOnly = False
        End If

        ' Clearing first keeps repeated Init calls from piling up old types and templates.
        Me.MappingTypes.Clear()
        Me.MappingTemplates.Clear()
        Me._mappings = mappings

        'Typen der Standardmappings festlegen
        For Each item As MappingTypeEnum In [Enum].GetValues(GetType(MappingTypeEnum))
            ' Result and Task get localized titles; every other enum member shows its enum name.
            Dim item_name As String = item.ToString
            If item = MappingTypeEnum.Result Then
                item_name = Telvolia.SeltaVia.App.Core.Resources.Strings.MappingTypeResult
            ElseIf item = MappingTypeEnum.Task Then
                item_name = Telvolia.SeltaVia.App.Core.Resources.Strings.MappingTypeTask
            End If

            ' Type receives the enum's underlying integer value.
            Me.MappingTypes.Add(New MappingType With {.Type = item, .Title = item_name})
        Next

        'Standardwerte einfügen (Standardmapping durch Umbenennen möglich)
        If mappings.Any() Then
            ' The resulting layout is: a blank entry at index 0, this separator at 1, then one
            ' entry per mapping. Example: mappings A and B give [blank, separator, A, B]. With no
            ' mappings the list stays empty and gets no blank entry.
            Me.MappingTemplates.Add(New MappingTemplate() With {.IsSeparator = True, .Title = "--- Eigene Mappings ---"})
        End If

        For Each item In mappings
            Dim new_template As New MappingTemplate With {
                        .Title = item.Name
                        }

            ' A mapping without an Id still gets a template, but its MappingId is left unset.
            If item.Id.HasValue Then new_template.MappingId = item.Id.Value
            Me.MappingTemplates.Add(new_template)
        Next

        If Me.MappingTemplates.Any() Then
            ' The blank first entry stands for "no template", which is why Executed only looks at
            ' index 1 and above.
            Me.MappingTemplates.Insert(0, New MappingTemplate)
        End If

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MappingTemplates"))

        'Auswahl entfernen oder wählen?
        Me.cboTemplate.SelectedIndex = -1
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TemplateSelected"))

    End Sub

#End Region

#Region "Methoden"

    Public Sub FocusFirst()


    End Sub

#End Region

#Region "Events"

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Uses the same rule as IsInError: the create command is disabled while the name is blank.
        e.CanExecute = Not String.IsNullOrWhiteSpace(Me.Mapping.Name)
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Dim ok As Boolean = False
        ' The host decides uniqueness; on rejection the dialog stays open and nothing is created.
        RaiseEvent CheckName(Me.Mapping.Name, ok)
        If Not ok Then
            MsgBox(Telvolia.SeltaVia.App.Core.Resources.Strings.MappingNameExists, MsgBoxStyle.Critical, Telvolia.SeltaVia.App.Core.Resources.Strings.AppDesigner_Title & " / Neues Mapping")
            e.Handled = True
            Return
        End If

        ' Index -1 (no selection) and 0 (the blank entry) both keep the draft as entered; the
        ' separator at 1 is skipped by IsSeparator.
        If cboTemplate.SelectedIndex >= 1 Then
            Dim template As MappingTemplate = cboTemplate.SelectedItem

            If Not template.IsSeparator Then
                ' A demo template is resolved from _demo_mappings only when that list has entries;
                ' otherwise the ElseIf searches the regular mappings.
                If template.IsDemoMapping AndAlso _demo_mappings.Any Then
                    'Neue Version eines Demo-Mappings erstellen
                    Dim demo_mapping As Mapping = (From f As Mapping In _demo_mappings
                                             Where f.Id = CType(cboTemplate.SelectedValue.MappingId, Guid?)).FirstOrDefault

                    If demo_mapping IsNot Nothing Then
                        ' The serialized and re-read object, not the source mapping, is the one
                        ' that receives the new values below.
                        Dim _json As String = MappingService.ToJson(demo_mapping)
                        Dim new_mapping As Mapping = MappingService.FromJson(_json)


                        ' Identity comes from the draft: the name, task flag and versions are
                        ' taken over, the Id is emptied, Database and TaskMapping get new Guids,
                        ' and every timestamp is set to one instant so creation equals
                        ' modification. The source must have non-null Database and TaskMapping.
                        new_mapping.Id = Guid.Empty
                        new_mapping.Name = Me.Mapping.Name
                        new_mapping.IsTaskMapping = Me.Mapping.IsTaskMapping
                        new_mapping.XmlVersion = Me.Mapping.XmlVersion
                        new_mapping.AppVersion = Me.Mapping.AppVersion
                        new_mapping.CreatedAt = DateTimeOffset.Now
                        new_mapping.ModifiedAt = new_mapping.CreatedAt
                        new_mapping.Database.Id = Guid.NewGuid
                        new_mapping.TaskMapping.Id = Guid.NewGuid
                        new_mapping.Database.CreatedAt = new_mapping.CreatedAt
                        new_mapping.Database.ModifiedAt = new_mapping.CreatedAt
                        new_mapping.TaskMapping.CreatedAt = new_mapping.CreatedAt
                        new_mapping.TaskMapping.ModifiedAt = new_mapping.CreatedAt

                        Me.Mapping = new_mapping

                    End If
                ElseIf _mappings.Any Then
                    'Neue Version eines vorhandenen Mappings erstellen
                    Dim _mapping As Mapping = (From f As Mapping In _mappings
                                             Where f.Id = CType(cboTemplate.SelectedValue.MappingId, Guid?)).FirstOrDefault

                    If _mapping IsNot Nothing Then
                        Dim _json As String = MappingService.ToJson(_mapping)
                        Dim new_mapping As Mapping = MappingService.FromJson(_json)

                        ' Applies the same adjustments as the demo branch, here to a mapping taken
                        ' from the caller's list.
                        new_mapping.Id = Guid.Empty
                        new_mapping.Name = Me.Mapping.Name
                        new_mapping.IsTaskMapping = Me.Mapping.IsTaskMapping
                        new_mapping.XmlVersion = Me.Mapping.XmlVersion
                        new_mapping.AppVersion = Me.Mapping.AppVersion
                        new_mapping.CreatedAt = DateTimeOffset.Now
                        new_mapping.ModifiedAt = new_mapping.CreatedAt
                        new_mapping.Database.Id = Guid.NewGuid
                        new_mapping.TaskMapping.Id = Guid.NewGuid
                        new_mapping.Database.CreatedAt = new_mapping.CreatedAt
                        new_mapping.Database.ModifiedAt = new_mapping.CreatedAt
                        new_mapping.TaskMapping.CreatedAt = new_mapping.CreatedAt
                        new_mapping.TaskMapping.ModifiedAt = new_mapping.CreatedAt

                        Me.Mapping = new_mapping
                    End If
                End If
                'Evtl. Id leeren, da Standardmapping, das als Template erzeugt wurde, verwendet wurde
                Me.Mapping.Id = Guid.Empty
            End If
        End If


        ' Marks the mapping, whether draft or clone, as unmodified before the host receives it.
        Me.Mapping.IsChanged = False
        RaiseEvent CreateMapping(Me.Mapping)

        e.Handled = True

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' No mapping is created; the host decides what cancelling means.
        RaiseEvent Cancel()
        e.Handled = True
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        'Name anpassen, wenn er für das alte oder neue Format typisch ist
        Try
            ' Source is read late-bound; if it has no IsChecked, the exception is swallowed and
            ' the name stays unchanged.
            If Not e.Source.IsChecked Then
                ' Only the two default names are swapped, so a name the user typed is never
                ' touched. Example: checking with "Mapping" gives "Aufgaben-Mapping", and
                ' unchecking turns it back.
                If Mapping.Name = "Aufgaben-Mapping" Then
                    Mapping.Name = "Mapping"
                End If
            Else
                If Mapping.Name = "Mapping" Then
                    Mapping.Name = "Aufgaben-Mapping"
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
