' Starts from the base default colors and sets IsCustomScheme; because serializers skip that flag,
' only this constructor restores it on load.
Imports System.Xml.Serialization

<XmlRootAttribute("ColorScheme", [Namespace]:="https://vendor.example/MetaApp")>
<XmlType([Namespace]:="https://vendor.example/MetaApp")>
<XmlInclude(GetType(ColorScheme))>
Public NotInheritable Class ColorSchemeCustom
    Inherits ColorScheme

    Public Sub New()
        MyBase.New()
        IsCustomScheme = True
    End Sub

End Class
