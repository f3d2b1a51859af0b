Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Konvertiert eine übergebene Datei Größe (bzw. eine Anzahl von Bytes) in eine visuelle Anzeige
''' Bsp. 1687161 Bytes = '1,61 MB'
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class FloatToSizeStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null or a value whose text is blank shows the "no file" message instead of a size.
        If value Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return "kein Datei gewählt"

        'Metric Prefix Postfix (KB, MB usw.)
        Dim prefix As String = "B"
        Dim fileSize As Decimal = 0

        'Wir gehen mal davon aus, dass wir im KB, MB, GB Bereich liegen
        Dim fs As Object = value

        ' Each step divides by 1024 and rounds to two places, for example 1687161 / 1048576 =
        ' 1.609, shown as 1.61 MB.
        Try
            ' The comparisons are late-bound on Object. If a conversion fails, the catch leaves 0
            ' and "B", giving "0 B".
            If fs < 1024 Then
                fileSize = CDec(fs)
            ElseIf fs >= 1024 AndAlso fs < 1048576.0 Then
                fileSize = Math.Round(fs / 1024, 2)
                prefix = "KB"
            ElseIf fs >= 1048576.0 AndAlso fs < 1073741824.0 Then
                fileSize = Math.Round(fs / 1048576.0, 2)
                prefix = "MB"
            ElseIf fs >= 1073741824.0 AndAlso fs < 1099511627776.0 Then
                fileSize = Math.Round(fs / 1073741824.0, 2)
                prefix = "GB"
            ElseIf fs >= 1099511627776.0 Then
                fileSize = Math.Round(fs / 1099511627776.0, 2)
                prefix = "TB"
            End If
        Catch ex As Exception
        End Try

        ' Decimal.ToString uses the current culture, so a German UI shows "1,61 MB".
        Return fileSize.ToString & " " & prefix
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
