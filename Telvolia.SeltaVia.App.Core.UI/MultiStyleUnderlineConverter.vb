' Underlines text for a MultiBinding when either of two Boolean values is True, checking values(1)
' before values(0). At least two values are needed.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports DalnoFen.Types

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleUnderlineConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is Boolean AndAlso CBool(values(1)) Then
            Return TextDecorations.Underline
        End If

        If values(0) IsNot Nothing AndAlso TypeOf (values(0)) Is Boolean AndAlso CBool(values(0)) Then
            Return TextDecorations.Underline
        End If

        ' Returns an empty collection rather than Nothing, so the target gets an explicit
        ' no-decoration value when both flags are False, Nothing or not Boolean.
        Return New TextDecorationCollection()

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
