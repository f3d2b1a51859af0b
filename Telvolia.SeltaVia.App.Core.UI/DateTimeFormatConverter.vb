' Turns date text into the sortable "s" pattern (year-month-day, "T", time) for display, and hands
' DateTime values back in the same pattern.
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class DateTimeFormatConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim _dateTime As DateTime
        ' Parsing tries the current thread culture first and then en-US. If both fail, _dateTime
        ' keeps its default value, and that default is what gets formatted.
        If Not DateTime.TryParse(CStr(value), _dateTime) Then
            DateTime.TryParse(CStr(value), CultureInfo.CreateSpecificCulture("en-US"), DateTimeStyles.None, _dateTime)
        End If

        Return _dateTime.ToString("s")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return ""

        If TypeOf (value) Is DateTime Then
            Return CDate(value).ToString("s")
        End If

        Return value
    End Function
End Class
