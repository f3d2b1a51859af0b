' Turns a resource key into the matching Canvas.xaml asset entry for WPF image binding. A blank
' key falls back to "appbar_phone".
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class StringImageToCanvasConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A fresh dictionary is built and loaded from the pack URI on every conversion, with
        ' nothing cached between calls.
        Dim resourceDictionary = New ResourceDictionary()

        resourceDictionary.Source = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Canvas.xaml")

        If Not String.IsNullOrWhiteSpace(value) Then
            Return resourceDictionary(value)
        End If

        ' Null, empty and whitespace-only keys all end up here.
        Return resourceDictionary("appbar_phone")

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
