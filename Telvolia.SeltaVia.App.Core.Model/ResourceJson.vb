' Holds a named binary resource: a key, a file-format string and raw bytes. It carries the same
' creation, modification and deletion timestamps and self-healing Id as the page model. The
' constructor stamps CreatedAt and copies it to ModifiedAt.
Imports DalnoFen.Interfaces.BriteNex

Public Class ResourceJson
    Implements IResource

    Public Sub New()
        CreatedAt = Date.Now
        ModifiedAt = CreatedAt
    End Sub
    Public Property FileFormat As String Implements IResource.FileFormat
    Public Property Key As String Implements IResource.Key
    ''' <summary>
    ''' Raw content bytes; the format is described only by the FileFormat string.
    ''' </summary>
    Public Property Value As Byte() Implements IResource.Value


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property CreatedAt As DateTimeOffset Implements IResource.CreatedAt

    ''' <summary>
    ''' Stays Nothing unless a deletion time is assigned.
    ''' </summary>
    Public Property DeletedAt As DateTimeOffset? Implements IResource.DeletedAt

    Public Property ModifiedAt As DateTimeOffset Implements IResource.ModifiedAt
    Private _id As New Guid?(Guid.NewGuid)

    Public Property Id As Guid? Implements IResource.Id
        Get
            Return _id
        End Get
        Set(value As Guid?)
            ' Nothing or Guid.Empty becomes a new Guid, so Id always holds a usable value.
            If Not value.HasValue OrElse value = Guid.Empty Then
                value = Guid.NewGuid()
            End If
            _id = value
        End Set
    End Property

    Public Property ReferenceId As Guid Implements IResource.ReferenceId
End Class
