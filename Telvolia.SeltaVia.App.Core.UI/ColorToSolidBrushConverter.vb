Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Drawing = System.Drawing
Imports Media = System.Windows.Media

''' <summary>
''' Konvertierung <see cref="System.Drawing.Color">System.Drawing.Color</see> zu
''' <see cref="System.Windows.Media.SolidColorBrush">System.Windows.Media.SolidColorBrush</see> im OneWay Betrieb oder 
''' bei "TwoWay" Nutzung mit Property-Changed-Binding Mode
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class ColorToSolidBrushConverter
    Implements IValueConverter


    ''' <summary>
    ''' Konvertierung in <see cref="System.Windows.Media.SolidColorBrush">System.Windows.Media.SolidBrush</see>
    ''' </summary>
    ''' <param name="value">Quelle: <see cref="System.Drawing.Color">System.Drawing.Color</see></param>
    ''' <param name="targetType">Ziel-Type: System.Windows.Media.SolidColorBrush</param>
    ''' <param name="parameter">Parameter: Nicht verwendet</param>
    ''' <param name="culture">Cultureinfo</param>
    ''' <returns><see cref="System.Windows.Media.SolidColorBrush">System.Windows.Media.SolidColorBrush</see></returns>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            ' A missing colour shows as a yellow brush.
            Return New Media.SolidColorBrush(Media.Colors.Yellow)

        End If

        Dim color As Drawing.Color = CType(value, Drawing.Color)

        ' Alpha is copied too, so transparency survives the conversion.
        Return New Media.SolidColorBrush(Media.Color.FromArgb(color.A, color.R, color.G, color.B))
    End Function


    ''' <summary>
    ''' Konvertierung in <see cref="System.Drawing.Color">System.Drawing.Color</see>.
    ''' Sobald Parameter OneWayToSource ist, wird dieser Converter für TwoWay Property verwendet
    ''' </summary>
    ''' <param name="value">Quelle <see cref="System.Windows.Media.SolidColorBrush">System.Windows.Media.SolidColorBrush</see></param>
    ''' <param name="targetType">Ziel-Type: <see cref="System.Drawing.Color">System.Drawing.Color</see></param>
    ''' <param name="parameter">Parameter: Nicht verwendet</param>
    ''' <param name="culture">Cultureinfo</param>
    ''' <returns><see cref="System.Drawing.Color">System.Drawing.Color</see></returns>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Null and blank strings both come back as White instead of an empty colour.
        If value Is Nothing Then
            Return Drawing.Color.White
        End If
        ' Accepted inputs are null, a string or a Media.Color. A SolidColorBrush itself is not
        ' handled here.
        If TypeOf value Is String Then
            If String.IsNullOrWhiteSpace(value) Then
                Return Drawing.Color.White
            End If
            ' FromHtml accepts forms such as "#RRGGBB" and named colours. An invalid string
            ' throws.
            Return Drawing.ColorTranslator.FromHtml(value)
        End If
        If TypeOf value Is Media.Color Then
            Dim color As Media.Color = CType(value, Media.Color)
            Return Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
        End If
        ' Any other input type throws.
        Throw New NotImplementedException()
    End Function
End Class
