Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Models
Imports DalnoFen.Types

Partial Public Class VisibilityCondition
    Implements IVisibilityCondition
    ''' <summary>
    ''' These are plain auto-properties, so setting CreatedAt, DeletedAt, Id or ModifiedAt raises no
    ''' PropertyChanged, unlike the IsEnabled and IsUIOnly setters below.
    ''' </summary>
    Property CreatedAt As DateTimeOffset Implements IVisibilityCondition.CreatedAt
    Property DeletedAt As DateTimeOffset? Implements IVisibilityCondition.DeletedAt
    Property Id As Guid? Implements IVisibilityCondition.Id
    Property ModifiedAt As DateTimeOffset Implements IVisibilityCondition.ModifiedAt
    Public Overrides Function ToString() As String
        Return String.Empty
    End Function

    Public Sub FromString(value As String)
        Throw New NotImplementedException()
    End Sub
    ''' <summary>
    ''' ReferenceId is also a plain auto-property without change notification, and it keeps
    ''' Guid.Empty because the constructor does not set it.
    ''' </summary>
    Property ReferenceId As Guid Implements IVisibilityCondition.ReferenceId
    ''' <summary>
    ''' Enabled and UI-only changes raise only PropertyChanged, never ControlChanged.
    ''' </summary>
    Property IsEnabled As Boolean Implements IVisibilityCondition.IsEnabled
        Set(value As Boolean)
            ' Only a real change is stored and announced; NameOf keeps the event's property name
            ' matching the property if the property is renamed.
            If value <> _is_enabled Then
                _is_enabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnabled)))
            End If
        End Set
        Get
            Return _is_enabled
        End Get
    End Property

    Property IsUIOnly As Boolean Implements IVisibilityCondition.IsUIOnly
        Set(value As Boolean)
            ' Follows the same rule as IsEnabled, so assigning the current value again raises no
            ' PropertyChanged.
            If value <> _is_uionly Then
                _is_uionly = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsUIOnly)))
            End If
        End Set
        Get
            Return _is_uionly
        End Get
    End Property
    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements IVisibilityCondition.PropertyChanged

    ''' <summary>
    ''' Each instance gets a fresh Id. ModifiedAt copies CreatedAt, so a new instance starts with
    ''' both at the same instant.
    ''' </summary>
    Sub New()
        Id = Guid.NewGuid()
        ' Now is read once and its value copied, not read twice, so ModifiedAt matches CreatedAt
        ' exactly, including the local offset.
        CreatedAt = DateTimeOffset.Now
        ModifiedAt = CreatedAt
    End Sub
End Class
