' Builds a preview text for a formula from two bound values. values(0) holds the formula mode as a
' name or number the enum can parse, and values(1) holds a format pattern. Any exception,
' including one from a null array, is swallowed and gives an empty string. An array length other
' than two, or a mode other than DateTime, Numbers and String, also gives an empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports DalnoFen.Types

<Localizability(LocalizationCategory.NeverLocalize)>
Public NotInheritable Class FormulaToPreviewTextConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            If values.Length = 2 Then
                ' If parsing fails, TryParse overwrites this with the enum's zero value, not with
                ' String.
                Dim _type As FormulaModeEnum = FormulaModeEnum.String
                'Wert Konvertieren
                [Enum].TryParse(CStr(values(0)), _type)

                Dim _value As String = CStr(values(1))
                Select Case _type
                    Case FormulaModeEnum.DateTime
                        Return "0d,00:00"

                    Case FormulaModeEnum.Numbers
                        If Not String.IsNullOrWhiteSpace(_value) Then
                            ' The four replacements swap "." and "," through placeholders, so a
                            ' pattern written the German way becomes a .NET custom format. For
                            ' example, "#.##0,00" becomes "#,##0.00", and 1000 formatted with
                            ' de-DE then gives "1.000,00".
                            _value = _value.Replace(".", "#POINT#")
                            _value = _value.Replace(",", "#COMMA#")
                            _value = _value.Replace("#POINT#", ",") 'Eigentlich "."
                            _value = _value.Replace("#COMMA#", ".") 'Eigentlich ","
                            Return String.Format(CultureInfo.CreateSpecificCulture(name:="de-DE"), "{0:" & _value & "}", 1000)
                        Else
                            Return "0"
                        End If

                    Case FormulaModeEnum.String
                        Return "Platzhalter"
                End Select
            End If
        Catch ee As Exception

        End Try

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
