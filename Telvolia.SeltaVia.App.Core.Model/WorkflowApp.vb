' Holds a workflow app's editable settings behind the ICApp interface and tracks whether they have
' been edited since the flag was last cleared. Most setters compare the new value with the stored
' field and return early when they are equal. Otherwise they set HasUnsavedChanges to True and
' raise PropertyChanged under their own name. HasUnsavedChanges raises HasChanged on every
' assignment, so one real edit fires HasChanged once and PropertyChanged one or two times. The
' constructor writes the backing fields directly, so a new instance starts with HasUnsavedChanges
' False and raises no events.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DalnoFen.Functions
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types

Public Class WorkflowApp
    Implements ICApp
    ''' <summary>
    ''' Backing list for Pages, created empty in the constructor, so Pages is non-null until a
    ''' caller assigns Nothing.
    ''' </summary>
    Private WithEvents _pages As ObservableCollection(Of IPage)

    Public Property AppVersion As String Implements ICApp.AppVersion

    Public Event HasChanged()

    Private WithEvents _resources As ObservableCollection(Of IResource)

    ''' <summary>
    ''' Backing fields for the change-tracked properties. The constructor writes them directly to
    ''' set defaults without marking the app unsaved.
    ''' </summary>
    Private _allow_send_with_invalid_data As Boolean
    Private _log_timestamp As Boolean
    Private _name As String
    Private _schema_color_id As Guid?
    Private _show_summary As Boolean
    Private _target_id As Guid?
    Private _task_description As String
    Private _valid_until As DateTimeOffset?
    Private _unsaved As Boolean
    Private _allow_task_reassign As Boolean
    Private _is_task_only As Boolean
    Private _canSaveOnLeavingApp As Boolean
    Private _customData As String
    Private _use_buttononlargescreen As Boolean
    Private _info_desc As String
    Private _info_version As String

    Public Property AllowSendWithInvalidData As Boolean Implements ICApp.AllowSendWithInvalidData
        Get
            Return _allow_send_with_invalid_data
        End Get
        Set(value As Boolean)
            ' Comparing before writing keeps a same-value assignment from marking the app unsaved
            ' or raising any event.
            If _allow_send_with_invalid_data = value Then Return
            ' HasUnsavedChanges is set before the field here, so HasChanged handlers still read
            ' the old value from the getter. AllowTaskReAssign and the setters after it write the
            ' field first, so their handlers see the new value.
            HasUnsavedChanges = True
            _allow_send_with_invalid_data = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AllowSendWithInvalidData)))
        End Set
    End Property

    Public Property CanceledName As String Implements ICApp.CanceledName

    Public Property CreatedAt As DateTimeOffset Implements ICApp.CreatedAt

    Public Property DeletedAt As DateTimeOffset? Implements ICApp.DeletedAt

    Public Property Id As Guid? Implements ICApp.Id

    Public Property Icon As Byte() Implements ICApp.Icon

    <Newtonsoft.Json.JsonProperty>
    Public Property Layout As ILayout Implements ICApp.Layout

    Public Function GetFormControl(formControlId As Guid) As IFormControl Implements ICApp.GetFormControl
        Throw New NotImplementedException()
    End Function

    Public Sub InitInputFields() Implements ICApp.InitInputFields
        Throw New NotImplementedException()
    End Sub

    Public Property LogTimestamp As Boolean Implements ICApp.LogTimestamp
        Get
            Return _log_timestamp
        End Get
        Set(value As Boolean)
            If _log_timestamp = value Then Return
            HasUnsavedChanges = True
            _log_timestamp = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LogTimestamp)))
        End Set
    End Property

    Public Property ModifiedAt As DateTimeOffset Implements ICApp.ModifiedAt

    Public Property Name As String Implements ICApp.Name
        Get
            Return _name
        End Get
        Set(value As String)
            ' VB's string "=" treats Nothing and "" as equal. Changing Name from Nothing to ""
            ' therefore returns here, and the stored value stays Nothing.
            If _name = value Then Return
            HasUnsavedChanges = True
            _name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End Set
    End Property

    ''' <summary>
    ''' Only HasUnsavedChanges calls this. The other setters raise PropertyChanged directly, so an
    ''' override sees only HasUnsavedChanges notifications.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    <Newtonsoft.Json.JsonProperty>
    Public Property Pages As IList(Of IPage) Implements ICApp.Pages
        Get
            Return _pages
        End Get
        Set(value As IList(Of IPage))
            ' Replacing the list raises PropertyChanged but leaves HasUnsavedChanges as it is. The
            ' value is stored in an ObservableCollection field, so at run time it must be an
            ' ObservableCollection(Of IPage).
            _pages = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Pages)))
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty>
    Public Property Resources As IList(Of IResource) Implements ICApp.Resources
        Get
            Return _resources
        End Get
        Set(value As IList(Of IResource))
            ' Same rule as Pages: the assigned list must be an ObservableCollection(Of IResource),
            ' and no unsaved flag is set.
            _resources = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Resources)))
        End Set
    End Property

    Public Property SchemaColorId As Guid? Implements ICApp.SchemaColorId
        Get
            Return _schema_color_id
        End Get
        Set(value As Guid?)
            ' Equals is used instead of "=" because VB's "=" on two nullables yields Nothing when
            ' either side is null, and If treats that as False. With "=", setting Nothing over
            ' Nothing would still mark the app unsaved, while Equals returns True for two nulls.
            If _schema_color_id.Equals(value) Then Return
            HasUnsavedChanges = True
            _schema_color_id = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaColorId)))
        End Set
    End Property

    Public Property ShowSummary As Boolean Implements ICApp.ShowSummary
        Get
            Return _show_summary
        End Get
        Set(value As Boolean)
            If _show_summary = value Then Return
            HasUnsavedChanges = True
            _show_summary = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ShowSummary)))
        End Set
    End Property

    Public Property Status As State Implements ICApp.Status

    Public Property TargetPageIdAfterSendResult As Guid? Implements ICApp.TargetPageIdAfterSendResult
        Get
            Return _target_id
        End Get
        Set(value As Guid?)
            ' Same null-aware Equals comparison as SchemaColorId, here on the page id stored in
            ' _target_id.
            If _target_id.Equals(value) Then Return
            HasUnsavedChanges = True
            _target_id = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TargetPageIdAfterSendResult)))
        End Set
    End Property

    Public Property TaskDescription As String Implements ICApp.TaskDescription
        Get
            Return _task_description
        End Get
        Set(value As String)
            If _task_description = value Then Return
            HasUnsavedChanges = True
            _task_description = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TaskDescription)))
        End Set
    End Property

    Public Property ValidUntil As DateTimeOffset? Implements ICApp.ValidUntil
        Get
            Return _valid_until
        End Get
        Set(value As DateTimeOffset?)
            ' Two null ValidUntil values compare equal through Equals, so clearing an already
            ' cleared date changes nothing.
            If _valid_until.Equals(value) Then Return
            HasUnsavedChanges = True
            _valid_until = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidUntil)))
        End Set
    End Property

    Public Property XmlVersion As String Implements ICApp.XmlVersion


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callers get a compiler warning pointing to IsChanged. However, IsChanged is a separate
    ''' auto-property that none of these setters update.
    ''' </summary>
    <Obsolete("use IsChanged in newer versions")>
    Public Property HasUnsavedChanges As Boolean
        Get
            Return _unsaved
        End Get
        Set(ByVal value As Boolean)
            ' PropertyChanged for this flag fires only when the value actually flips.
            If (value <> _unsaved) Then
                _unsaved = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("HasUnsavedChanges"))
            End If
            ' HasChanged fires on every assignment, even True over True. Each change-tracked
            ' setter therefore produces one HasChanged per real edit.
            RaiseEvent HasChanged()
        End Set
    End Property

    ''' <summary>
    ''' Plain auto-property with no change tracking and no event.
    ''' </summary>
    Public Property IsChanged() As Boolean Implements ICApp.IsChanged

    Public Property ReferenceId() As Guid Implements ICApp.ReferenceId

    Public Property Service As Object Implements ICApp.Service

    Public Property AllowTaskReAssign As Boolean Implements ICApp.AllowTaskReAssign
        Get
            Return _allow_task_reassign
        End Get
        Set(ByVal value As Boolean)
            ' Here the field is written before HasUnsavedChanges, so HasChanged handlers already
            ' see the new value.
            If (value <> _allow_task_reassign) Then
                _allow_task_reassign = value
                HasUnsavedChanges = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AllowTaskReAssign)))
            End If
        End Set
    End Property

    Public Property IsTaskOnly As Boolean Implements ICApp.IsTaskOnly
        Get
            Return _is_task_only
        End Get
        Set(ByVal value As Boolean)
            If (value <> _is_task_only) Then
                _is_task_only = value
                HasUnsavedChanges = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTaskOnly)))
            End If
        End Set
    End Property

    Public Property ServerTimeStamp As Nullable(Of DateTimeOffset) Implements ICApp.ServerTimeStamp

    Public Property ReportTemplateId As Nullable(Of Guid) Implements ICApp.ReportTemplateId

    Public Property CanSaveOnLeavingApp As Boolean Implements ICApp.CanSaveOnLeavingApp
        Get
            Return _canSaveOnLeavingApp
        End Get
        Set(ByVal value As Boolean)
            If (value <> _canSaveOnLeavingApp) Then
                _canSaveOnLeavingApp = value
                HasUnsavedChanges = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CanSaveOnLeavingApp)))
            End If
        End Set
    End Property

    Public Property CustomData As String Implements ICApp.CustomData
        Get
            Return _customData
        End Get
        Set(value As String)
            ' There is no equality guard. Any assignment, even CustomData = CustomData, marks the
            ' app unsaved and raises HasChanged and PropertyChanged.
            _customData = value
            HasUnsavedChanges = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CustomData)))
        End Set
    End Property


    Public Property UseButtonNavigationOnLargeScreen As Boolean Implements ICApp.UseButtonNavigationOnLargeScreen
        Get
            Return _use_buttononlargescreen
        End Get
        Set(value As Boolean)
            If value <> _use_buttononlargescreen Then
                _use_buttononlargescreen = value
                HasUnsavedChanges = True
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UseButtonNavigationOnLargeScreen)))
            End If
        End Set
    End Property

    Public Property InfoDescription As String Implements ICApp.InfoDescription
        Get
            Return _info_desc
        End Get
        Set(value As String)
            ' Unguarded like CustomData: reassigning the same text still marks the app unsaved.
            _info_desc = value
            HasUnsavedChanges = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(InfoDescription)))
        End Set
    End Property

    Public Property InfoVersion As String Implements ICApp.InfoVersion
        Get
            Return _info_version
        End Get
        Set(value As String)
            ' Unguarded as well, so any write, including the default "1.0" again, sets
            ' HasUnsavedChanges.
            _info_version = value
            HasUnsavedChanges = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(InfoVersion)))
        End Set
    End Property

    ''' <summary>
    ''' Defaults go into fields or plain auto-properties, so construction leaves HasUnsavedChanges
    ''' False and raises neither HasChanged nor PropertyChanged.
    ''' </summary>
    Public Sub New()
        AppVersion = "1.0"
        _allow_send_with_invalid_data = False
        CreatedAt = DateTimeOffset.Now
        ' Layout is a plain auto-property, so assigning it here raises no events.
        Layout = New DalnoFen.Models.BriteNex.Layout()
        _log_timestamp = True
        _pages = New ObservableCollection(Of IPage)()
        _resources = New ObservableCollection(Of IResource)()
        ' Default schema color id. Setting SchemaColorId to this same Guid later is a no-op
        ' because of the Equals guard.
        _schema_color_id = New Guid("{36906C08-5787-4B3E-AE7D-7D146B9ABF01}")
        _show_summary = True
        XmlVersion = "2.0"
        _unsaved = False
        _canSaveOnLeavingApp = True
        _use_buttononlargescreen = False
        _info_desc = ""
        _info_version = "1.0"

        ' Starting ModifiedAt equal to CreatedAt, both taken from the same DateTimeOffset.Now
        ' reading, makes a fresh app look unmodified by its timestamps.
        ModifiedAt = CreatedAt
    End Sub
End Class
