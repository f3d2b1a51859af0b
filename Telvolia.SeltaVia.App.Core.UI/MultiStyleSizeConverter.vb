' Resolves a font size as a boxed Double for a MultiBinding, letting a size override in values(1)
' win over a base size in values(0). Both branches use one size table and return as soon as a
' member matches, so Nothing or a value of another type is skipped rather than rejected.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports DalnoFen.Types


<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleSizeConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Sizes are in device-independent units: Larger 16, Large 14, Small 10, Smaller 8. Any other
    ''' member in values(1) falls through to values(0), then to the parameter, then to 12. Needs at
    ''' least two values.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is TextSizeEnum Then
            Dim size As TextSizeEnum = values(1)

            Select Case size
                Case TextSizeEnum.Larger
                    ' The Integer is converted to the text "16" and parsed back, so the result is
                    ' the Double 16.
                    Return Double.Parse(16)
                Case TextSizeEnum.Large
                    Return Double.Parse(14)
                Case TextSizeEnum.Small
                    Return Double.Parse(10)
                Case TextSizeEnum.Smaller
                    Return Double.Parse(8)
            End Select
        End If

        If values(0) IsNot Nothing AndAlso TypeOf (values(0)) Is TextSizeEnum Then
            Dim size As TextSizeEnum = values(0)

            Select Case size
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
            ' The parameter is parsed as text with the current culture: "11" gives 11, and text
            ' that is not a number throws FormatException.
            Return Double.Parse(parameter)
        End If

        Return Double.Parse(12) 'Default font size

    End Function

    ''' <summary>
    ''' Throws, so the MultiBinding must be one-way.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
