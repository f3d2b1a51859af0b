' Dark color scheme. The constructor sets the German title and a fixed Guid identity, then parses
' three background colors and three font colors from ARGB hex strings with ColorTranslator.
Imports System.Drawing

Public NotInheritable Class ColorSchemeDark
    Inherits ColorScheme

    Sub New()
        Title = "Dunkelmodus"
        Id = New Guid("945861c4-97b4-4b3b-87a5-4c63d0b36767")
        SchemaColor1 = ColorTranslator.FromHtml("#FF696969")
        SchemaColor2 = ColorTranslator.FromHtml("#FFC0C0C0")
        SchemaColor3 = ColorTranslator.FromHtml("#FF000000")
        SchemaFontColor1 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor2 = ColorTranslator.FromHtml("#FF969696")
        SchemaFontColor3 = ColorTranslator.FromHtml("#FFFFFFFF")
    End Sub

End Class
