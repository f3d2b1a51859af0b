' Converts individual style settings into WPF text properties: Boolean flags into bold, italic or
' underline, TextSizeEnum into a Double font size, TextAlignmentEnum into a HorizontalAlignment,
' and nullable System.Drawing colours into a SolidColorBrush. MultiStyleColorToBrushConverter
' layers up to three colour sources and delegates to StyleColorToBrushConverter, or to
' StringToBrush for the base value, so its output follows theirs. NullValueToSolidBrushConverter
' picks one of two application brushes depending on whether the value is set. Every ConvertBack
' here throws, so each binding must be one-way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports DalnoFen.Types

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleBoldToFontConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf (value) Is Boolean AndAlso CBool(value) Then
            ' FontWeightConverter parses the name "Bold" into the FontWeights.Bold value. False,
            ' Nothing or a non-Boolean value falls through to Nothing.
            Return New FontWeightConverter().ConvertFromString("Bold")
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleColorToBrushConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Priority runs values(2), then values(1), then values(0). A third value is read only when
        ' exactly three are bound, so a two-value binding never indexes past its end. At least two
        ' values are needed either way.
        If values.Length = 3 AndAlso values(2) IsNot Nothing AndAlso TypeOf (values(2)) Is System.Nullable(Of System.Drawing.Color) Then
            Dim converter As StyleColorToBrushConverter = New StyleColorToBrushConverter()
            Return converter.Convert(values(2), targetType, parameter, culture)
        End If

        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is System.Nullable(Of System.Drawing.Color) Then
            Dim converter As StyleColorToBrushConverter = New StyleColorToBrushConverter()
            Return converter.Convert(values(1), targetType, parameter, culture)
        End If

        Dim converter2 As StringToBrush = New StringToBrush()
        ' Neither override is a set colour, so the base values(0) goes to StringToBrush with the
        ' same target type, parameter and culture.
        Return converter2.Convert(values(0), targetType, parameter, culture)

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleAlignmentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Center and Right are matched explicitly. Left, any other member, Nothing and non-enum
        ' values all give Left, unlike the multi-value alignment converters, whose fallback member
        ' is Center.
        If value IsNot Nothing AndAlso TypeOf (value) Is DalnoFen.Types.TextAlignmentEnum Then
            Dim p As DalnoFen.Types.TextAlignmentEnum = value
            Select Case p
                Case DalnoFen.Types.TextAlignmentEnum.Center
                    Return HorizontalAlignment.Center
                Case DalnoFen.Types.TextAlignmentEnum.Right
                    Return HorizontalAlignment.Right
                Case Else
                    Return HorizontalAlignment.Left
            End Select
        End If
        Return HorizontalAlignment.Left
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleUnderlineToFontConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf (value) Is Boolean AndAlso CBool(value) Then
            Return TextDecorations.Underline
        End If
        ' Any value other than a Boolean True gives Nothing rather than an empty collection.
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleItalicToFontConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf (value) Is Boolean AndAlso CBool(value) Then
            ' FontStyleConverter parses "Italic" into the FontStyles.Italic value.
            Return New FontStyleConverter().ConvertFromString("Italic")
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleSizeToDoubeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Uses the same table as MultiStyleSizeConverter: Larger 16, Large 14, Small 10, Smaller
        ' 8. Any other member, Nothing or a non-enum value falls through to the parameter and then
        ' to 12.
        If value IsNot Nothing AndAlso TypeOf (value) Is TextSizeEnum Then
            Dim p As TextSizeEnum = value
            Select Case p
                Case TextSizeEnum.Larger
                    Return Double.Parse(16)
                Case TextSizeEnum.Large
                    Return Double.Parse(14)
                Case TextSizeEnum.Small
                    Return Double.Parse(10)
                Case TextSizeEnum.Smaller
                    Return Double.Parse(8)
            End Select
        End If

        If parameter IsNot Nothing Then
            ' The parameter is parsed as text with the current culture, so "9" gives 9 and
            ' non-numeric text throws FormatException.
            Return Double.Parse(parameter)
        End If

        Return Double.Parse(12) 'Default font size
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class StyleColorToBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing colour, whether Nothing or an empty Nullable, gives black unless the parameter
        ' is a System.Drawing.Color, which then supplies the colour. A value of any other type
        ' makes DirectCast throw InvalidCastException.
        If value Is Nothing OrElse Not DirectCast(value, System.Nullable(Of System.Drawing.Color)).HasValue Then
            Dim t As SolidColorBrush = New SolidColorBrush(Media.Colors.Black)
            If parameter IsNot Nothing AndAlso TypeOf (parameter) Is System.Drawing.Color Then
                Dim c As System.Drawing.Color = DirectCast(parameter, System.Drawing.Color)
                ' Channels are copied with alpha, so A 255, R 255, G 0, B 0 gives an opaque red
                ' brush.
                t = New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
            End If
            Return t
        End If

        Dim v As Nullable(Of System.Drawing.Color) = CType(value, System.Nullable(Of System.Drawing.Color))

        ' Color here is the WPF Media colour, since System.Drawing is not imported. A 128, R 0, G
        ' 0, B 255 gives a half-transparent blue brush.
        Return New SolidColorBrush(Color.FromArgb(v.Value.A, v.Value.R, v.Value.G, v.Value.B))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class NullValueToSolidBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' Any non-null value, even False or 0, picks MainHeaderBrush, and Nothing picks
            ' MainForegroundBrush. TryFindResource returns Nothing for a key it cannot find rather
            ' than throwing, and Application.Current must be set.
            Return Application.Current.TryFindResource("MainHeaderBrush")
        End If

        Return Application.Current.TryFindResource("MainForegroundBrush")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
