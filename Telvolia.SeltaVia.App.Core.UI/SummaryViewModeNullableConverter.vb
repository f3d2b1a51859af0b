Imports DalnoFen.Types
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class SummaryViewModeNullableConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing value is shown as Never.
        If value Is Nothing OrElse (TypeOf (value) Is SummaryViewModeEnum? AndAlso Not CType(value, SummaryViewModeEnum?).HasValue) Then
            Return SummaryViewModeEnum.Never
        End If

        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Passes the value through unchanged, so the Never default is never written back by this
        ' converter.
        Return value
    End Function
End Class
