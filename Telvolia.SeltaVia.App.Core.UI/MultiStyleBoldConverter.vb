Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports DalnoFen.Types

''' <summary>
''' Turns two bound values into a font weight for a WPF multi-binding by checking values(1) before
''' values(0); a boxed True in either gives Bold, otherwise Normal.
''' </summary>
<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class MultiStyleBoldConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Needs at least two values. True in either value gives Bold. False in values(1) does not
    ''' override True in values(0).
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values(1) IsNot Nothing AndAlso TypeOf (values(1)) Is Boolean AndAlso CBool(values(1)) Then
            Return New FontWeightConverter().ConvertFromString("Bold")
        End If

        ' Reached only when values(1) is Nothing, not a Boolean, or False; a non-Boolean such as
        ' the string "True" is skipped by the type test rather than converted.
        If values(0) IsNot Nothing AndAlso TypeOf (values(0)) Is Boolean AndAlso CBool(values(0)) Then
            Return New FontWeightConverter().ConvertFromString("Bold")
        End If

        ' Both False, both Nothing, or any mix of non-Boolean values ends here.
        Return FontWeights.Normal
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
