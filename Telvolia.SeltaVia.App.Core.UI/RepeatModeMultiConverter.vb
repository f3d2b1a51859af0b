' Combines a control type in values(0) and a Design in values(1) into one Boolean. ConvertBack
' returns Nothing, so only the source-to-target direction has an effect.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports DalnoFen.Types

Public NotInheritable Class RepeatModeMultiConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' While either binding still delivers UnsetValue, the result is False and no cast is
        ' tried.
        If Not values(0) Is DependencyProperty.UnsetValue And Not values(1) Is DependencyProperty.UnsetValue Then
            Try
                ' True only for an Options element whose design is not None. A failed cast is swallowed
                ' and gives False.
                If DirectCast(values(0), FormControlType) = FormControlType.Options AndAlso DirectCast(values(1), Design) <> Design.None Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
