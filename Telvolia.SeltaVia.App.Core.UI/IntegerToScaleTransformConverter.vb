' Turns a number into a vertical ScaleTransform. ScaleY takes the value after CInt rounding, and
' ScaleX keeps its default of 1, so -1 mirrors the element vertically.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public NotInheritable Class IntegerToScaleTransformConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return New ScaleTransform() With {
            .ScaleY = CInt(value)
        }
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
