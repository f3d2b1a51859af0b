' Models one page: a list of form controls plus timestamps and identifiers. Content is always
' stored as an ObservableCollection, and the Newtonsoft JsonProperty attribute marks it for
' serialization. The constructor stamps the creation time. The Id setter guarantees a non-empty
' Guid whatever value is assigned.
Imports System.Collections.ObjectModel
Imports DalnoFen.Interfaces.BriteNex


Public Class PageJson
    Implements IPage
#Region "Constructors"
    ''' <summary>
    ''' Starts as an empty collection, so a new page has Content that is not Nothing.
    ''' </summary>
    Private WithEvents _content As New ObservableCollection(Of IFormControl)
    <Newtonsoft.Json.JsonProperty>
    Public Property Content As IList(Of IFormControl) Implements IPage.Content
        Get
            Return _content
        End Get
        Set(value As IList(Of IFormControl))
            ' An ObservableCollection is kept as the same instance. Any other list is copied into
            ' a new one. Assigning Nothing leaves Content as Nothing.
            Dim observable = TryCast(value, ObservableCollection(Of IFormControl))
            If observable Is Nothing AndAlso value IsNot Nothing Then
                observable = New ObservableCollection(Of IFormControl)(value)
            End If
            _content = observable
        End Set
    End Property

    Public Property Title As String Implements IPage.Title

    ''' <summary>
    ''' Date of initial page Instance Creation
    ''' </summary>
    Public Property CreatedAt As DateTimeOffset Implements IPage.CreatedAt

    ''' <summary>
    ''' Date of Page Instance deletion. When not deleted, <see cref="DeletedAt"/> is null.
    ''' </summary>
    Public Property DeletedAt As DateTimeOffset? Implements IPage.DeletedAt

    ''' <summary>
    ''' Date of last Page Instance modification. <see cref="ModifiedAt"/> defaults to <see cref="CreatedAt"/> on instance creation.
    ''' </summary>
    Public Property ModifiedAt As DateTimeOffset Implements IPage.ModifiedAt
    ' Default Constructor
    Public Sub New()
        ' Date.Now converts to DateTimeOffset with the local offset. ModifiedAt copies it so both
        ' start equal.
        CreatedAt = Date.Now
        ModifiedAt = CreatedAt
    End Sub

    Private _id As New Guid?(Guid.NewGuid)
    Public Property Id As Guid? Implements IPage.Id
        Get
            Return _id
        End Get
        Set(value As Guid?)
            ' Nothing or Guid.Empty is replaced with a fresh Guid, so Id is never null or empty
            ' after any assignment.
            If Not value.HasValue OrElse value = Guid.Empty Then
                value = Guid.NewGuid()
            End If
            _id = value
        End Set
    End Property

    Public Property ReferenceId As Guid Implements IPage.ReferenceId

#End Region


#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' PropertyChanged is raised only through this method, which derived classes can override.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
    End Sub
#End Region
End Class
