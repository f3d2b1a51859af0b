' A built-in scheme. After the base defaults, it sets a title, a constant Id shared by every
' instance, and the scheme and font colors; the eight-digit codes begin with alpha FF, so all are
' opaque.
Imports System.Drawing

Public NotInheritable Class ColorSchemeBlue
    Inherits ColorScheme

    Public Sub New()
        MyBase.New()
        Title = "Blau"
        Id = New Guid("36906c08-5787-4b3e-ae7d-7d146b9abf01")
        SchemaColor1 = ColorTranslator.FromHtml("#FF2767A7")
        SchemaColor2 = ColorTranslator.FromHtml("#FF6495ED")
        SchemaColor3 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor1 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor2 = ColorTranslator.FromHtml("#FF6495ED")
        SchemaFontColor3 = ColorTranslator.FromHtml("#FF000000")
    End Sub
End Class
