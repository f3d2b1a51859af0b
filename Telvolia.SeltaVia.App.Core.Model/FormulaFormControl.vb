' Defines a formula control whose designer metadata follows its formula mode. The constructor
' turns on styling and then applies the metadata for the current base FormulaMode. Each later
' change of FormulaMode applies it again through HandleMode.
Imports DalnoFen.Types
Public Class FormulaFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.ShowStyling = True
        Me.HandleMode()
    End Sub
   
    Public Overrides Property FormulaMode As FormulaModeEnum
        Get
            Return MyBase.FormulaMode
        End Get
        Set(value As FormulaModeEnum)
            ' Assigning the mode it already has does nothing. On a real change, the notice is
            ' raised before HandleMode updates the header, icon and description.
            If Not MyBase.FormulaMode = value Then
                MyBase.FormulaMode = value
                Me.Changed("FormulaMode")
                Me.HandleMode()
            End If
        End Set
    End Property
    
    Private Sub HandleMode()
        Me.ShowContentStyling = True
        Me.Mode = TimeMode.None
        ' Numbers, String and DateTime all use the formula type and category, and differ only in
        ' header, icon and description. Any other mode value keeps the type, header and icon that
        ' were set before.
        Select Case MyBase.FormulaMode
            Case FormulaModeEnum.Numbers
                Me.Type = FormControlType.Formula
                Me.Header = "Rechenergebnis"
                Me.SetImage = "1plus"
                Me.Category = CategoryTypeEnum.Formula
                Me.Description = "Zeigt das Ergebnis einer Rechenoperation an. Wird im Ergebnis und im Report angezeigt."
            Case FormulaModeEnum.String
                Me.Type = FormControlType.Formula
                Me.Header = "Textergebnis"
                Me.SetImage = "aplus"
                Me.Category = CategoryTypeEnum.Formula
                Me.Description = "Zeigt das Ergebnis einer Textformel an. Wird im Ergebnis und im Report angezeigt."
            Case FormulaModeEnum.DateTime
                Me.Type = FormControlType.Formula
                Me.Header = "Zeitraumergebnis"
                Me.SetImage = "calplus"
                Me.Category = CategoryTypeEnum.Formula
                Me.Description = "Zeigt das Ergebnis einer Datums-/Zeitoperation an. Wird im Ergebnis und im Report angezeigt."
        End Select
        Me.ShowContent = True
        Me.ShowReadOnly = False
    End Sub
End Class
