Imports System.Globalization
Imports System.Windows.Data
Imports DalnoFen.Types

Public NotInheritable Class CategoryTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Enum members are compared as their integer codes. A value that cannot convert to
        ' Integer, such as non-numeric text, throws here.
        Select Case CInt(value)
            Case CategoryTypeEnum.Edit
                Return "Erfassen"
            Case CategoryTypeEnum.Show
                Return "Anzeigen"
            Case CategoryTypeEnum.Report
                Return "Ergebnisse"
            Case CategoryTypeEnum.Selection
                Return "Auswahl"
            Case CategoryTypeEnum.Shift
                Return "Position-, Datum-, Zeit"
            Case CategoryTypeEnum.Upcoming
                Return "Demnächst"
            Case CategoryTypeEnum.[Structure]
                Return "Struktur"
        End Select
        ' Codes without a label show up as their number's text rather than failing the
        ' binding.
        Return value.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only one-way bindings can use this converter. Writing back to the source throws.
        Throw New NotImplementedException()
    End Function
End Class
