' Data binding record implementing IDataBinding. Content and Target raise PropertyChanged only
' when the value changes, and the Id setter ensures Id always holds a non-empty Guid. Clone
' returns a member-by-member shallow copy.
Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex

Public Class DataBindingJson
    Implements IDataBinding


    Public Property Content As String Implements IDataBinding.Content
        Get
            Return _content
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as an empty string. Assigning Nothing while
            ' Content is "" therefore neither stores it nor raises an event.
            If _content <> value Then
                _content = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Content"))
            End If
        End Set
    End Property

    Private _content As String = ""

    Public Property Target As DalnoFen.Types.DataBindingTargetEnum Implements IDataBinding.Target
        Get
            Return _target
        End Get
        Set(value As DalnoFen.Types.DataBindingTargetEnum)
            If _target <> value Then
                _target = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Target"))
            End If
        End Set
    End Property

    Private _target As DalnoFen.Types.DataBindingTargetEnum = DalnoFen.Types.DataBindingTargetEnum.DataList


    Public Property CreatedAt As DateTimeOffset Implements IDataBinding.CreatedAt
    Public Property DeletedAt As DateTimeOffset? Implements IDataBinding.DeletedAt

    Public Property Id As Guid? Implements IDataBinding.Id
        Get
            Return _id
        End Get
        Set(value As Guid?)
            ' Null or Guid.Empty is replaced by a fresh Guid. For example, assigning Guid.Empty
            ' stores a new random Guid instead, and no event is raised.
            If Not value.HasValue OrElse value.Value = Guid.Empty Then
                ' generate a new guid
                value = Guid.NewGuid
            End If
            _id = value
        End Set
    End Property
    Private _id As Guid? = Guid.NewGuid

    Public Property ModifiedAt As DateTimeOffset Implements IDataBinding.ModifiedAt

    Public Property ReferenceId As Guid Implements IDataBinding.ReferenceId

    Public Function Clone() As DataBindingJson
        ' MemberwiseClone copies every field. The copy keeps the same Id and the same
        ' PropertyChanged subscribers as the original.
        Return DirectCast(Me.MemberwiseClone(), DataBindingJson)
    End Function

    Sub New()
        ' ModifiedAt starts equal to CreatedAt. Id is already set by its field initializer.
        Me.CreatedAt = DateTimeOffset.Now
        Me.ModifiedAt = CreatedAt
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements IDataBinding.PropertyChanged

End Class
