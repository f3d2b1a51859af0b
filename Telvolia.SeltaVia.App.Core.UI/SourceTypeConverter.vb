Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Telvolia.SeltaVia.App.Core.Definitions

Public NotInheritable Class SourceTypeConverter
    Implements IValueConverter


    ''' <summary>
    ''' Wenn übergebener SourceTyp gleich dem Control Parameter, dann wird Visibility.Visible, sonst Visibility.Collapsed zurückgegeben.
    ''' </summary>
    ''' <param name="value">Übergabewert: SourceTyp</param>
    ''' <param name="targetType">Zieltyp: Visibility</param>
    ''' <param name="parameter">Control Parameter: SourceTyp</param>
    ''' <param name="culture">Cultureinfo</param>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' If either string does not parse, TryParse sets its result to 0, so two unparseable
        ' inputs compare equal and the element becomes Visible.
        Dim sourceType As ConditionSourceTypeEnum = 0
        Dim parameterSourceType As ConditionSourceTypeEnum = 0

        [Enum].TryParse(CStr(value), sourceType)
        [Enum].TryParse(CStr(parameter), parameterSourceType)

        If sourceType = parameterSourceType Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed

    End Function
    ''' <summary>
    ''' Ignores the target value and always reports OberflächenControl as the source type.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return ConditionSourceTypeEnum.OberflächenControl
    End Function
End Class
