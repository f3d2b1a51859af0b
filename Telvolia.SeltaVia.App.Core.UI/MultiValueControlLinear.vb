Imports Telvolia.SeltaVia.App.Core.Definitions

''' <summary>
''' Value editor of one rule in VisibilityConditionWindow. When the source field offers values
''' (Source, then CustomSource; keys are shown, values are stored) the editor is a choice list,
''' with an empty first entry when Nullable is set; otherwise it is a text box, multi-line for a
''' multiline source. MultiValue is bound two-way by default.
''' </summary>
Public Class MultiValueControlLinear
    Inherits ContentControl

    ''' <summary>
    ''' MultiValue has no change callback, so a new value never rebuilds the editor; it reaches the
    ''' current editor only through the value binding.
    ''' </summary>
    Public Shared ReadOnly MultiValueProperty As DependencyProperty = DependencyProperty.Register("MultiValue", GetType(String), GetType(MultiValueControlLinear), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    ''' <summary>
    ''' SourceType, Source, CustomSource and Nullable each call OnEditorChanged on change, so
    ''' setting any of them replaces the current editor with a new one.
    ''' </summary>
    Public Shared ReadOnly SourceTypeProperty As DependencyProperty = DependencyProperty.Register("SourceType", GetType(ConditionSourceTypeEnum), GetType(MultiValueControlLinear), New FrameworkPropertyMetadata(ConditionSourceTypeEnum.Default, AddressOf OnEditorChanged))
    Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(IDictionary(Of String, String)), GetType(MultiValueControlLinear), New FrameworkPropertyMetadata(Nothing, AddressOf OnEditorChanged))
    Public Shared ReadOnly CustomSourceProperty As DependencyProperty = DependencyProperty.Register("CustomSource", GetType(IDictionary(Of String, String)), GetType(MultiValueControlLinear), New FrameworkPropertyMetadata(Nothing, AddressOf OnEditorChanged))
    Public Shared ReadOnly NullableProperty As DependencyProperty = DependencyProperty.Register("Nullable", GetType(Boolean), GetType(MultiValueControlLinear), New FrameworkPropertyMetadata(False, AddressOf OnEditorChanged))

    Public Property MultiValue As String
        Get
            Return GetValue(MultiValueProperty)
        End Get
        Set(value As String)
            SetValue(MultiValueProperty, value)
        End Set
    End Property

    Public Property SourceType As ConditionSourceTypeEnum
        Get
            Return GetValue(SourceTypeProperty)
        End Get
        Set(value As ConditionSourceTypeEnum)
            SetValue(SourceTypeProperty, value)
        End Set
    End Property

    Public Property Source As IDictionary(Of String, String)
        Get
            Return GetValue(SourceProperty)
        End Get
        Set(value As IDictionary(Of String, String))
            SetValue(SourceProperty, value)
        End Set
    End Property

    Public Property CustomSource As IDictionary(Of String, String)
        Get
            Return GetValue(CustomSourceProperty)
        End Get
        Set(value As IDictionary(Of String, String))
            SetValue(CustomSourceProperty, value)
        End Set
    End Property

    Public Property Nullable As Boolean
        Get
            Return GetValue(NullableProperty)
        End Get
        Set(value As Boolean)
            SetValue(NullableProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With the default values there are no choices and SourceType is not multiline, so a
    ''' single-line text box is shown until a bound property changes.
    ''' </summary>
    Public Sub New()
        BuildEditor()
    End Sub

    Private Shared Sub OnEditorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, MultiValueControlLinear).BuildEditor()
    End Sub

    ''' <summary>
    ''' Each call creates a new control and replaces Content, so the old editor's own state, such as
    ''' caret position or an open drop-down, is lost; only MultiValue survives.
    ''' </summary>
    Private Sub BuildEditor()
        Dim choices As New List(Of KeyValuePair(Of String, String))
        ' Source entries come before CustomSource entries, and duplicates are kept. For example,
        ' Source {A→1} and CustomSource {A→2} give two entries both shown as "A".
        If Source IsNot Nothing Then choices.AddRange(Source)
        If CustomSource IsNot Nothing Then choices.AddRange(CustomSource)
        ' UpdateSourceTrigger.PropertyChanged writes every keystroke or selection to MultiValue at
        ' once, not only when focus leaves.
        Dim value_binding As New Binding(NameOf(MultiValue)) With {.Source = Me, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
        If choices.Any() Then
            ' The empty entry stores Nothing, so choosing it sets MultiValue to Nothing rather
            ' than "". Because it is added only after choices were found, Nullable with no sources
            ' still gives a text box.
            If Nullable Then choices.Insert(0, New KeyValuePair(Of String, String)("", Nothing))
            ' Selection is matched on the stored value, so a MultiValue equal to none of the
            ' values shows no selected entry.
            Dim combo As New ComboBox With {.ItemsSource = choices, .DisplayMemberPath = "Key", .SelectedValuePath = "Value"}
            combo.SetBinding(ComboBox.SelectedValueProperty, value_binding)
            Content = combo
        Else
            Dim box As New TextBox
            ' Only the multiline type lets Enter insert line breaks and wraps long text; every
            ' other type gets a single-line box.
            If SourceType = ConditionSourceTypeEnum.multiline Then
                box.AcceptsReturn = True
                box.TextWrapping = TextWrapping.Wrap
            End If
            box.SetBinding(TextBox.TextProperty, value_binding)
            Content = box
        End If
    End Sub

End Class
