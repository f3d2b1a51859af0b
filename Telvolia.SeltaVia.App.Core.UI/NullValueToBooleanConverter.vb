' Reports whether a bound value is non-null, and any non-null parameter inverts the answer.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class NullValueToBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only the parameter's presence counts, not its content. A value of Nothing gives False
        ' with no parameter and True with one, such as "x".
        If value Is Nothing Then
            If parameter IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Else
            If parameter IsNot Nothing Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only, because ConvertBack throws.
        Throw New NotImplementedException()
    End Function

End Class
