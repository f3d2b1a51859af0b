' IMapping list that XML-serializes as a Mappings root in a fixed namespace; data contracts name
' each item Mapping.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Imports DalnoFen.Interfaces.Pris

#Region "Mappings"

<XmlType(Namespace:="https://vendor.example/MetaApp/Mapping"),
XmlRoot("Mappings", Namespace:="https://vendor.example/MetaApp/Mapping"),
CollectionDataContract(Name:="Mappings", ItemName:="Mapping")>
Public Class MappingList
    Inherits List(Of IMapping)

End Class

#End Region
