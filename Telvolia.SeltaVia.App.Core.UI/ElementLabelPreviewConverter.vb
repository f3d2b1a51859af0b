Imports System.Globalization
Imports System.Windows.Data
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Types

Public NotInheritable Class ElementLabelPreviewConverter
    Implements IValueConverter
    ''' <summary>
    ''' OneWay-Converter zum Anzeigen der Bezeichung z.B. im Element-Baum.
    ''' </summary>
    ''' <param name="value">Quell-Wert (Bezeichnung der ausgewählten FormControlDesigner)</param>
    ''' <param name="targetType">Ziel-Type (String)</param>
    ''' <param name="parameter">FormControlDesigner</param>
    ''' <param name="culture">Cultur-Info</param>
    ''' <returns>Bezeichnung (String)</returns>
    ''' <remarks>
    ''' Source: Hinweis auf Pflichteingabe ( » Ja: +" *", » Nein: +"") 
    ''' Maskierung/Read-Only ( » Ja: +" 🔒", » Nein: +""") 
    ''' Bezeichnung
    ''' </remarks>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The text is built from the element passed as parameter. The bound value is returned
        ' unchanged only when the parameter is not a FormControlDesigner.
        If TypeOf (parameter) Is FormControlDesigner Then
            Dim _element = CType(parameter, FormControlDesigner) : Dim _label As String = _element.Label
            ' Suffix order: " *", then " 🔒", then " (ƒormel)".
            If _element.Required Then
                _label = _label & " *"
            End If
            If _element.IsReadOnly Then
                _label = _label & " 🔒"
            End If
            ' Unlike the multi-value converter, any data binding also adds the formula marker,
            ' even if the type is not Formula.
            If _element.Type = FormControlType.Formula OrElse _element.DataBindings.Any Then
                _label = _label & " (ƒormel)"
            End If

            Return _label
        End If
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
