Imports System.Globalization
Imports DalnoFen.Interfaces.BriteNex
Imports System.Windows.Data
Imports Telvolia.SeltaVia.App.Core.Services

''' <summary>
'''   Bitmap aus Value-Bindings erzeugen
''' </summary>
Public NotInheritable Class Base64ValuesToBitmapImageConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns the result of AppService.StringToByte for the first value's Content when there is
    ''' one, and otherwise a placeholder image path that a non-blank converter parameter can
    ''' replace.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value must be an IList(Of IValue) or Nothing; CType throws for any other type, and
        ' Nothing leads to the placeholder.
        Dim _values As IList(Of IValue) = CType(value, IList(Of IValue))

        'Platzhalter Bild
        Dim _displayImagePath As String = "pack://application:,,,/Telvolia.App.Core.UI;component/Images/empty_image.png"

        'Eigenes Platzhalterbild über den Parameter
        If parameter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(parameter) Then
            ' A parameter that is empty or only whitespace keeps the default placeholder path.
            _displayImagePath = CType(parameter, String)
        End If

        'Bild konvertieren
        If _values IsNot Nothing AndAlso _values.Any AndAlso Not String.IsNullOrWhiteSpace(_values.First.Content) Then
            ' Only the first entry is used and any later values are ignored. A blank Content falls
            ' back to the placeholder.
            Return AppService.StringToByte(_values.First.Content)
        Else
            'Platzhalter Bild
            Return _displayImagePath
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter is one-way, so any write-back through this binding throws.
        Throw New NotImplementedException()
    End Function
End Class
