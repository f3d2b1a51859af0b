' A built-in scheme. Its Id is a constant, so every instance carries the same one; it replaces
' only the six scheme and font colors and keeps the base error, navigation and validation colors.
Imports System.Drawing

Public NotInheritable Class ColorSchemeGray
    Inherits ColorScheme

    Public Sub New()
        MyBase.New()
        Title = "Anthrazit"
        Id = New Guid("740bf46e-aac7-4e2e-a9e4-a52b3bd37f2a")
        SchemaColor1 = ColorTranslator.FromHtml("#FF525454")
        SchemaColor2 = ColorTranslator.FromHtml("#FF969696")
        SchemaColor3 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor1 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor2 = ColorTranslator.FromHtml("#FF969696")
        SchemaFontColor3 = ColorTranslator.FromHtml("#FF000000")
    End Sub
End Class
