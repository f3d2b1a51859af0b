Imports System.Globalization
Imports System.Windows.Data
Imports DalnoFen.Types

''' <summary>
''' Multi-Value-Converter zum Anzeigen der Bezeichung z.B. im Element-Baum.
''' Source: Hinweis auf Pflichteingabe ( » Ja: +" *", » Nein: +"") 
''' Maskierung/Read-Only ( » Ja: +" 🔒", » Nein: +""") 
''' Bezeichnung
''' 
''' Übergabeparameter:
''' 0: Label
''' 1: Read-Only
''' 2: Required
''' 3: Control Type
''' </summary>
Public NotInheritable Class MultiElementLabelPreviewConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim _label As String = CType(values(0), String)
        Dim _readOnly As Boolean = CType(values(1), Boolean)
        Dim _required As Boolean = CType(values(2), Boolean)
        ' values(3) arrives as an integer and is converted to the enum. The slot order is fixed as
        ' listed in the summary.
        Dim _controlType As FormControlType = CType(values(3), Integer)

        'Nur Anzeige für Formular Bezeichnungen (Ausnahme Button)
        'Status Button Bezeichnung wird im SelectionTreeView überschrieben
        Select Case _controlType
            ' These types show the raw label without required, read-only or formula markers.
            Case FormControlType.Button, FormControlType.Button, FormControlType.Text
                Return _label
        End Select

        ' Suffixes are appended in a fixed order, for example a required, read-only formula "Name"
        ' becomes "Name * 🔒 (ƒormel)".
        If _required Then
            _label = _label & " *"
        End If
        If _readOnly Then
            _label = _label & " 🔒"
        End If
        ' Only the Formula type adds this marker here. Data bindings are not considered.
        If _controlType = FormControlType.Formula Then
            _label = _label & " (ƒormel)"
        End If

        Return _label
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
