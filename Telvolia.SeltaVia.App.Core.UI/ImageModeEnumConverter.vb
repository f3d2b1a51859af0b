Imports DalnoFen.Types

Public NotInheritable Class ImageModeEnumConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Nothing becomes None, so the target always receives an enum value.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            Return DalnoFen.Types.ImageModeEnum.None
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Reverses Convert by storing None back as Nothing, so an empty value survives a round
    ''' trip.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If TypeOf (value) Is DalnoFen.Types.ImageModeEnum AndAlso value = DalnoFen.Types.ImageModeEnum.None Then
            Return Nothing
        Else
            Return value
        End If
    End Function

End Class
