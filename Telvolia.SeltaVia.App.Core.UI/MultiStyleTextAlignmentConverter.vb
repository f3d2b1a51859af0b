' Resolves a TextAlignment for a MultiBinding from two TextAlignmentEnum values, with values(1)
' winning over values(0), then from the converter parameter, then Center. ReturnValue maps Left
' and Right to their counterparts and every other member to Center.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports DalnoFen.Types

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleTextAlignmentConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Needs at least two values; an entry of any other type falls through to the next source.
        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is DalnoFen.Types.TextAlignmentEnum Then
            Return ReturnValue(System.Enum.Parse(GetType(DalnoFen.Types.TextAlignmentEnum), values(1)))
        End If

        If values(0) IsNot Nothing AndAlso TypeOf (values(0)) Is DalnoFen.Types.TextAlignmentEnum Then
            Return ReturnValue(System.Enum.Parse(GetType(DalnoFen.Types.TextAlignmentEnum), values(0)))
        End If

        Dim [shared] As DalnoFen.Types.TextAlignmentEnum = DalnoFen.Types.TextAlignmentEnum.Center

        If parameter IsNot Nothing Then
            ' Parameter text such as "Left" gives Left. A failed parse sets [shared] to the enum's
            ' zero value rather than keeping Center.
            TextAlignmentEnum.TryParse(parameter, [shared])
        End If

        Return ReturnValue([shared])

    End Function

    ''' <summary>
    ''' Throws, so bindings must be one-way.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Private Function ReturnValue(value As DalnoFen.Types.TextAlignmentEnum) As TextAlignment
        Select Case value
            Case DalnoFen.Types.TextAlignmentEnum.Left
                Return TextAlignment.Left
            Case DalnoFen.Types.TextAlignmentEnum.Right
                Return TextAlignment.Right
            Case Else
                Return TextAlignment.Center
        End Select
    End Function

End Class
