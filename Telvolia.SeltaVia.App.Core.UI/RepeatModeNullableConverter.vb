Imports DalnoFen.Types
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class RepeatModeNullableConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' A missing value is shown as Inline.
        If value Is Nothing OrElse (TypeOf (value) Is RepeatModeEnum? AndAlso Not CType(value, RepeatModeEnum?).HasValue) Then
            Return RepeatModeEnum.Inline
        End If

        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' ConvertBack passes the value through unchanged, so the Inline default is never written
        ' back by this converter.
        Return value
    End Function
End Class
