' A built-in scheme with a fixed title and constant Id. As in the other built-ins,
' SchemaFontColor2 repeats SchemaColor2, SchemaColor3 is white and SchemaFontColor3 is black.
Imports System.Drawing

Public NotInheritable Class ColorSchemeGreen
    Inherits ColorScheme

    Public Sub New()
        MyBase.New()
        Title = "Grün"
        Id = New Guid("1eab8003-0440-4175-b546-2f4675e510ca")
        SchemaColor1 = ColorTranslator.FromHtml("#FF2EB82E")
        SchemaColor2 = ColorTranslator.FromHtml("#FF7FFF00")
        SchemaColor3 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor1 = ColorTranslator.FromHtml("#FFFFFFFF")
        SchemaFontColor2 = ColorTranslator.FromHtml("#FF7FFF00")
        SchemaFontColor3 = ColorTranslator.FromHtml("#FF000000")
    End Sub
End Class
