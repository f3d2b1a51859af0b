Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Drawing = System.Drawing

''' <summary>
''' A layout colour (System.Drawing.Color, or an HTML colour string) as a brush. An unset or empty
''' colour leaves the target property at its default.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StringToBrush
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim source As Drawing.Color = Drawing.Color.Empty
        If TypeOf value Is Drawing.Color Then
            source = CType(value, Drawing.Color)
        ElseIf TypeOf value Is String AndAlso Not String.IsNullOrWhiteSpace(CStr(value)) Then
            source = Drawing.ColorTranslator.FromHtml(CStr(value))
        End If
        If source.IsEmpty Then Return DependencyProperty.UnsetValue
        Return New SolidColorBrush(Color.FromArgb(source.A, source.R, source.G, source.B))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' With the parameter "reverse" a non-empty text is visible and an empty one collapsed; without it
''' the other way round.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StringToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim has_text As Boolean = value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.ToString())
        Dim reverse As Boolean = "reverse".Equals(parameter)
        Return If(has_text = reverse, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' With the parameter "reverse" a count above zero is visible and zero collapsed; without it the
''' other way round.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class CountToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim has_items As Boolean = value IsNot Nothing AndAlso System.Convert.ToInt32(value) > 0
        Dim reverse As Boolean = "reverse".Equals(parameter)
        Return If(has_items = reverse, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Text content as a number, for example a star rating stored as "3". Text that is no whole
''' number gives 0.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StringToIntegerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim number As Integer = 0
        If value IsNot Nothing Then Integer.TryParse(value.ToString(), number)
        Return number
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return If(value Is Nothing, String.Empty, value.ToString())
    End Function
End Class

''' <summary>
''' A text as inlines for BindableTextBlock: line breaks become LineBreaks and placeholders written
''' as ##name## (see TextEditorDialog) are shown in bold.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class TextToInlineConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim inlines As New ObservableCollection(Of Inline)
        Dim text As String = If(value Is Nothing, String.Empty, value.ToString())
        Dim lines As String() = text.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
        For i As Integer = 0 To lines.Length - 1
            If i > 0 Then inlines.Add(New LineBreak())
            ' Splitting at "##" puts the placeholder names at the odd positions.
            Dim parts As String() = lines(i).Split(New String() {"##"}, StringSplitOptions.None)
            For p As Integer = 0 To parts.Length - 1
                ' An odd part without a closing "##" is plain text that keeps its opening "##".
                Dim is_placeholder As Boolean = p Mod 2 = 1 AndAlso p < parts.Length - 1
                Dim part As String = If(p Mod 2 = 1, "##" & parts(p) & If(is_placeholder, "##", ""), parts(p))
                If part.Length = 0 Then Continue For
                Dim run As New Run(part)
                If is_placeholder Then run.FontWeight = FontWeights.Bold
                inlines.Add(run)
            Next
        Next
        Return inlines
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
