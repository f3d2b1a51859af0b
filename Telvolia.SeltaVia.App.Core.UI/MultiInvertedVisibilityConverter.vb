' Maps a numeric flag in values(0) to Visibility: 0 collapses the element and any other value
' shows it. The Group check on values(1) takes priority over the flag.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports DalnoFen.Types

Public NotInheritable Class MultiInvertedVisibilityConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' A group is always collapsed, whatever the flag in values(0) says.
        If values(1) IsNot Nothing AndAlso values(1) IsNot DependencyProperty.UnsetValue AndAlso values(1) = FormControlType.Group Then
            Return Visibility.Collapsed
        End If

        ' Returning UnsetValue lets the binding use its FallbackValue or the property default
        ' while the flag is not yet available.
        If values(0) Is DependencyProperty.UnsetValue Then
            Return DependencyProperty.UnsetValue
        End If
        ' Values from 0 to 255 convert to Byte; a number outside that range overflows and throws.
        Dim enabled = CType(values(0), Byte)

        If enabled = 0 Then
            Return Visibility.Collapsed
        End If
        Return Visibility.Visible
    End Function


    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
