' Negates a Boolean in both directions, so a two-way binding returns the original value on its way
' back.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Konvertiert einen Boolean Wert in einen contraren Wert  
''' </summary>
Public NotInheritable Class InvertedBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CBool treats Nothing as False, so a null value gives True. Text such as "True" is also
        ' accepted, while other text throws.
        Dim convertValue As Boolean = CBool(value)
        If convertValue Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim convertValue As Boolean = CBool(value)
        If convertValue Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
