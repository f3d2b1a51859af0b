' Maps a category type number to a German label for WPF display binding. Conversion runs one way
' only, since ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data
Imports DalnoFen.Types

Public NotInheritable Class CategoryTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CInt lets both CategoryTypeEnum values and plain integers reach the cases below, which
        ' compare the values numerically; a value that cannot convert to an integer throws here.
        Select Case CInt(value)
            Case CategoryTypeEnum.Input
                Return "Erfassen"
            Case CategoryTypeEnum.Display
                Return "Anzeigen"
            Case CategoryTypeEnum.Formula
                Return "Ergebnisse"
            Case CategoryTypeEnum.Selector
                Return "Auswahl"
            Case CategoryTypeEnum.DateTime
                Return "Position-, Datum-, Zeit"
            Case CategoryTypeEnum.Upcoming
                Return "Demnächst"
            Case CategoryTypeEnum.Structur
                Return "Struktur"
        End Select
        ' Numbers with no matching case pass through as their own text, so an unmatched 42
        ' displays as "42".
        Return value.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
