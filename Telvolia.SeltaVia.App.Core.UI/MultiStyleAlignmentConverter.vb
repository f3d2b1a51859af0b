' Resolves a HorizontalAlignment for a MultiBinding from two TextAlignmentEnum values, where
' values(1) overrides values(0), then from the converter parameter, then Left. ReturnValue sends
' Left and Right to their counterparts and every other member to Center.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports DalnoFen.Types

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleAlignmentConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' At least two values are required, and a value that is not a TextAlignmentEnum is passed
        ' over rather than treated as an error.
        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is DalnoFen.Types.TextAlignmentEnum Then
            Return ReturnValue(System.Enum.Parse(GetType(DalnoFen.Types.TextAlignmentEnum), values(1)))
        End If

        If values(0) IsNot Nothing AndAlso TypeOf (values(0)) Is DalnoFen.Types.TextAlignmentEnum Then
            Return ReturnValue(System.Enum.Parse(GetType(DalnoFen.Types.TextAlignmentEnum), values(0)))
        End If

        Dim [shared] As DalnoFen.Types.TextAlignmentEnum = DalnoFen.Types.TextAlignmentEnum.Left

        If parameter IsNot Nothing Then
            ' A parameter such as "Right" gives Right. If parsing fails, TryParse resets [shared]
            ' to the enum's zero value, so the Left default holds only when no parameter is given.
            TextAlignmentEnum.TryParse(parameter, [shared])
        End If

        Return ReturnValue([shared])

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Private Function ReturnValue(value As DalnoFen.Types.TextAlignmentEnum) As HorizontalAlignment
        Select Case value
            Case DalnoFen.Types.TextAlignmentEnum.Left
                Return HorizontalAlignment.Left
            Case DalnoFen.Types.TextAlignmentEnum.Right
                Return HorizontalAlignment.Right
            Case Else
                Return HorizontalAlignment.Center
        End Select
    End Function

End Class
