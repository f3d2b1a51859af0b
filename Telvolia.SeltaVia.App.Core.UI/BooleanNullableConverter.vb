Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class BooleanNullableConverter
    Implements IValueConverter

    ''' <summary>
    ''' Konvertiert für  Boolean  Nullable&lt;Boolean&gt; für einen Radio-Button
    ''' z.B. für Enthält Formular ja, nein, teils-teils
    ''' </summary>
    ''' <param name="value">Boolean oder Nullable&lt;Boolean&gt;</param>
    ''' <param name="targetType">To Nullable&lt;Boolean&gt; | Boolean</param>
    ''' <param name="parameter">false oder true (Default)</param>
    ''' <param name="culture">Spracheinstellung</param>
    ''' <returns>Wenn Parameter true ist, dann wird true bei allen "Nothing"-Werten übergeben.
    ''' Ansonsten wird false bei Nothing übergeben</returns>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim parameterValue As Boolean
        ' A missing parameter, or one that is not "true"/"false", counts as the default True.
        If Not Boolean.TryParse(parameter, parameterValue) Then parameterValue = True

        ' A boxed Boolean matches here. Nothing does not match and falls through to return the
        ' parameter value.
        If TypeOf (value) Is Boolean? Then
            Dim Ergebnis As Boolean? = CType(value, Boolean?)
            ' Parameter true: checked only for True. Parameter false: checked only for False.
            If parameterValue Then
                If Ergebnis.HasValue AndAlso Ergebnis.Value Then
                    Return True
                End If
                Return False
            Else
                If Ergebnis.HasValue AndAlso Not Ergebnis.Value Then
                    Return True
                End If
                Return False
            End If
        End If
        Return parameterValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim parameterValue As Boolean
        If Not Boolean.TryParse(parameter, parameterValue) Then parameterValue = True
        If TypeOf (value) Is Boolean Then
            Dim Ergebnis As Boolean = CType(value, Boolean)
            ' A checked button gives the parameter, for example true gives true; an unchecked one
            ' gives Nothing.
            If Not Ergebnis Then
                Return Nothing
            Else
                Return parameterValue
            End If
        End If
        ' Non-Boolean input yields Nothing.
        Return Nothing
    End Function
End Class
