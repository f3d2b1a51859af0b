' Links a LinkTypeEnum property to radio buttons. Each button carries one link type as its
' parameter and is checked when the bound value equals it.
Imports DalnoFen.Types
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class LinkTypeToBooleanConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Both sides go through Enum.Parse, so value and parameter may each be an enum value or
        ' its name. A null or unknown name throws.
        Dim a = [Enum].Parse(GetType(LinkTypeEnum), value)
        Dim b = [Enum].Parse(GetType(LinkTypeEnum), parameter)
        Return a = b
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If CType(value, Boolean) Then
            Return [Enum].Parse(GetType(LinkTypeEnum), parameter)
        Else
            ' Unchecking returns the opposite link type. A parameter of AND gives OR,
            ' and every other parameter gives AND.
            If [Enum].Parse(GetType(LinkTypeEnum), parameter) = LinkTypeEnum.AND Then
                Return LinkTypeEnum.OR
            Else
                Return LinkTypeEnum.AND
            End If
        End If
    End Function
End Class
