
''' <summary>
''' Attached button settings. BtnType names the kind of button ("Primary", "Secondary", ...) for
''' styles to trigger on; Height and Width size the button they are set on.
''' </summary>
Public NotInheritable Class ButtonControl

    ''' <summary>
    ''' BtnType only holds text, with an empty default and no change callback; nothing in this class
    ''' reacts to it, so it takes effect only where something reads it.
    ''' </summary>
    Public Shared ReadOnly BtnTypeProperty As DependencyProperty = DependencyProperty.RegisterAttached("BtnType", GetType(String), GetType(ButtonControl),
        New FrameworkPropertyMetadata(String.Empty))

    ''' <summary>
    ''' The callback copies each new value to the element's own Height; it runs only on a change, so
    ''' the NaN default is never pushed and the element keeps its size until this is set.
    ''' </summary>
    Public Shared ReadOnly HeightProperty As DependencyProperty = DependencyProperty.RegisterAttached("Height", GetType(Double), GetType(ButtonControl),
        New FrameworkPropertyMetadata(Double.NaN, Sub(d, e) CType(d, FrameworkElement).Height = CDbl(e.NewValue)))

    ''' <summary>
    ''' Works like Height: each new value is written to the element's Width, and setting NaN returns
    ''' it to automatic sizing.
    ''' </summary>
    Public Shared ReadOnly WidthProperty As DependencyProperty = DependencyProperty.RegisterAttached("Width", GetType(Double), GetType(ButtonControl),
        New FrameworkPropertyMetadata(Double.NaN, Sub(d, e) CType(d, FrameworkElement).Width = CDbl(e.NewValue)))

    ''' <summary>
    ''' These Get and Set accessors let XAML use ButtonControl.BtnType, Height and Width as attached
    ''' properties.
    ''' </summary>
    Public Shared Function GetBtnType(element As DependencyObject) As String
        Return CStr(element.GetValue(BtnTypeProperty))
    End Function

    Public Shared Sub SetBtnType(element As DependencyObject, value As String)
        element.SetValue(BtnTypeProperty, value)
    End Sub

    Public Shared Function GetHeight(element As DependencyObject) As Double
        Return CDbl(element.GetValue(HeightProperty))
    End Function

    Public Shared Sub SetHeight(element As DependencyObject, value As Double)
        element.SetValue(HeightProperty, value)
    End Sub

    Public Shared Function GetWidth(element As DependencyObject) As Double
        Return CDbl(element.GetValue(WidthProperty))
    End Function

    Public Shared Sub SetWidth(element As DependencyObject, value As Double)
        element.SetValue(WidthProperty, value)
    End Sub
End Class
