Imports System.Globalization
Imports DalnoFen.Types

''' <summary>
''' A small square icon in the colour of a control category; the parameter is its size in pixels
''' (16 when none is given).
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class FormControlCategoryEnumToIcon
    Implements IValueConverter

    Private Shared ReadOnly CategoryColors As Color() = {Colors.SteelBlue, Colors.SeaGreen, Colors.DarkOrange, Colors.MediumPurple,
        Colors.Gray, Colors.LightGray, Colors.SlateGray, Colors.IndianRed}

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Dim size As Double = 16
        If parameter IsNot Nothing Then Double.TryParse(parameter.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, size)
        Dim index As Integer = System.Convert.ToInt32(value)
        Dim fill As Color = If(index >= 0 AndAlso index < CategoryColors.Length, CategoryColors(index), Colors.Gray)
        Dim drawing As New GeometryDrawing(New SolidColorBrush(fill), Nothing, New RectangleGeometry(New Rect(0, 0, size, size), size / 4, size / 4))
        Dim icon As New DrawingImage(drawing)
        icon.Freeze()
        Return icon
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' The display name of a control category; the names are those of CategoryTextConverter.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class FormControlCategoryEnumToResString
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return String.Empty
        Return New CategoryTextConverter().Convert(value, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' True for the categories whose controls hold an entered or computed value that a condition can
''' test (input, date/time, selection and formula controls).
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class FormControlTypeListFilter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is CategoryTypeEnum Then Return False
        Select Case CType(value, CategoryTypeEnum)
            Case CategoryTypeEnum.Input, CategoryTypeEnum.DateTime, CategoryTypeEnum.Selector, CategoryTypeEnum.Formula
                Return True
        End Select
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' The name of a control type (or of any value), empty for none.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class TypeToString
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(value Is Nothing, String.Empty, value.ToString())
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Collapsed when the enum value is missing or has the name given as parameter, else visible.
''' </summary>
<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class EnumToVisibilityConverterInverse
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Visibility.Collapsed
        If parameter IsNot Nothing AndAlso String.Equals(value.ToString(), parameter.ToString(), StringComparison.OrdinalIgnoreCase) Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
