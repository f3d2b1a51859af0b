' Builds a Thickness from a number, either on every side or through a parameter template in which
' "#" marks the sides that take the bound value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class IntegerToThicknessConverter
    Implements IValueConverter

    ''' <summary>
    '''   Wandelt einen int in ein Thickness Objekt
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' With no parameter the value fills all four sides, so 4 gives a Thickness of 4
        ' everywhere.
        If String.IsNullOrWhiteSpace(parameter) Then
            Return New Thickness(CInt(value))
        Else
            'Left,Top,Right,Bottom
            Dim thickness = CStr(parameter).Split(","c)

            ' The template needs four comma-separated parts, and only a part that is exactly "#"
            ' is replaced. Parameter "0,#,0,#" with value 5 gives Left 0, Top 5, Right 0, Bottom
            ' 5.
            If thickness(0) = "#" Then
                thickness(0) = value.ToString
            End If
            If thickness(1) = "#" Then
                thickness(1) = value.ToString
            End If
            If thickness(2) = "#" Then
                thickness(2) = value.ToString
            End If
            If thickness(3) = "#" Then
                thickness(3) = value.ToString
            End If

            Return New Thickness(CDbl(thickness(0)), CDbl(thickness(1)), CDbl(thickness(2)), CDbl(thickness(3)))
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
