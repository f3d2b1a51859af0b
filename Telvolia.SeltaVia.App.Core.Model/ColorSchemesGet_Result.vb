' Collects IColorSchema items in a list that serializes, through XML or data contracts, as
' ColorSchemes with ColorScheme elements.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.Designer

<XmlRoot("ColorSchemes", [Namespace]:="https://devteam.example/MetaApp"), _
XmlType([Namespace]:="https://devteam.example/MetaApp"), _
CollectionDataContract(Name:="ColorSchemes", ItemName:="ColorScheme")> _
Public Class ColorSchemesGet_Result
    Inherits List(Of IColorSchema)

End Class
