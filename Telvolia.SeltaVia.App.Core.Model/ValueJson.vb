' Holds one value entry of a form control and reports every effective change through
' INotifyPropertyChanged. Most setters compare before assigning and raise PropertyChanged only
' when the stored value actually differs. Id is kept non-empty by its setter. Changes inside the
' attached label style are forwarded as a LabelStyle change. Clone gives a shallow copy.
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Models.BriteNex
Imports Newtonsoft.Json

Public Class ValueJson
    Implements IValue

    ''' <summary>
    ''' Newtonsoft.Json skips Parent, so a deserialized value has Parent Nothing until something
    ''' assigns it afterwards.
    ''' </summary>
    <JsonIgnore>
    Public Property Parent As IFormControl

    Private _content As String = ""
    Public Property Content As String Implements DalnoFen.Interfaces.BriteNex.IValue.Content
        Get
            Return _content
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over the
            ' initial "" raises no event and leaves "" stored.
            If _content <> value Then
                _content = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Content)))
            End If
        End Set
    End Property

    Private _goto As System.Guid = Guid.Empty
    Public Property [Goto] As System.Guid Implements DalnoFen.Interfaces.BriteNex.IValue.Goto
        Get
            Return _goto
        End Get
        Set(value As System.Guid)
            ' Guid.Empty is the starting value, so setting Goto to Guid.Empty on a fresh instance
            ' raises nothing.
            If _goto <> value Then
                _goto = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf([Goto])))
            End If
        End Set
    End Property

    Private _is_default As Boolean = False
    Public Property IsDefault As Boolean Implements DalnoFen.Interfaces.BriteNex.IValue.IsDefault
        Get
            Return _is_default
        End Get
        Set(value As Boolean)
            If _is_default <> value Then
                _is_default = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsDefault)))
            End If
        End Set
    End Property

    Private _text As String = ""
    Public Property Text As String Implements DalnoFen.Interfaces.BriteNex.IValue.Text
        Get
            Return _text
        End Get
        Set(value As String)
            If _text <> value Then
                _text = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Text)))
            End If
        End Set
    End Property

    Private _target As String = ""
    Public Property Target As String Implements DalnoFen.Interfaces.BriteNex.IValue.Target
        Get
            Return _target
        End Get
        Set(value As String)
            If _target <> value Then
                _target = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Target)))
            End If
        End Set
    End Property

    Public Property CreatedAt As DateTimeOffset Implements IValue.CreatedAt
    Public Property DeletedAt As Nullable(Of DateTimeOffset) Implements IValue.DeletedAt

    ''' <summary>
    ''' Each instance gets its own fresh Guid at construction, before any setter runs.
    ''' </summary>
    Private _id As Guid? = Guid.NewGuid()
    Public Property Id As Guid? Implements IValue.Id
        Get
            Return _id
        End Get
        Set(value As Guid?)
            ' Nothing or Guid.Empty is replaced by a new Guid, so Id is never null or empty. An
            ' incoming empty id therefore does not survive but becomes a different random id each
            ' time. Unlike the other setters, this one raises no PropertyChanged.
            If Not value.HasValue OrElse value.Value = Guid.Empty Then
                value = Guid.NewGuid()
            End If
            _id = value
        End Set
    End Property

    Public Property ModifiedAt As DateTimeOffset Implements IValue.ModifiedAt
    Public Property ReferenceId As Guid Implements IValue.ReferenceId

    ''' <summary>
    ''' Unlike the other string fields, this one starts as Nothing. Because VB string comparison
    ''' treats Nothing and "" as equal, setting "" stores nothing and raises no event.
    ''' </summary>
    Private _custom_data As String
    Public Property CustomData As String Implements DalnoFen.Interfaces.BriteNex.IValue.CustomData
        Get
            Return _custom_data
        End Get
        Set(value As String)
            If _custom_data <> value Then
                _custom_data = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(CustomData)))
            End If
        End Set
    End Property

    Private _is_preview As Boolean = False
    Public Property IsPreview As Boolean Implements DalnoFen.Interfaces.BriteNex.IValue.IsPreview
        Get
            Return _is_preview
        End Get
        Set(value As Boolean)
            If _is_preview <> value Then
                _is_preview = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsPreview)))
            End If
        End Set
    End Property

    Private _is_search As Boolean = False
    Public Property IsSearch As Boolean Implements DalnoFen.Interfaces.BriteNex.IValue.IsSearch
        Get
            Return _is_search
        End Get
        Set(value As Boolean)
            If _is_search <> value Then
                _is_search = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsSearch)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns into this TextStyle field, so the value given must be a TextStyle or
    ''' Nothing. WithEvents moves the handler below from the old style to each newly assigned one.
    ''' </summary>
    Private WithEvents _label_style As TextStyle
    Public Property LabelStyle As ITextStyle Implements IValue.LabelStyle
        Get
            Return Me._label_style
        End Get
        Set(value As ITextStyle)
            ' Unlike the other setters there is no equality check, so reassigning the same style
            ' still raises PropertyChanged.
            Me._label_style = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Me.LabelStyle)))
        End Set
    End Property
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ' Function
    Public Function Clone() As ValueJson
        ' The copy is shallow: it keeps the same Id and refers to the same Parent and LabelStyle
        ' objects as the original.
        Return MemberwiseClone()
    End Function
    Sub New()
        ' CreatedAt and ModifiedAt start identical, taken from local time with its offset.
        CreatedAt = DateTimeOffset.Now
        ModifiedAt = CreatedAt
    End Sub


    ''' <summary>
    ''' Any property change inside the current label style is re-raised as a LabelStyle change, so
    ''' listeners on this value also see nested style edits.
    ''' </summary>
    Private Sub _label_style_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _label_style.PropertyChanged
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Me.LabelStyle)))
    End Sub
End Class
