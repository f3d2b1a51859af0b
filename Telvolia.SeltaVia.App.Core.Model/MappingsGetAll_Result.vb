' Holds IMapping items in a list that serializes as Mappings with Mapping elements, under a
' mapping namespace rather than the general one.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.Pris

<XmlRoot("Mappings", [Namespace]:="https://devteam.example/MetaApp/Mapping"), _
XmlType([Namespace]:="https://devteam.example/MetaApp/Mapping"), _
CollectionDataContract(Name:="Mappings", ItemName:="Mapping")> _
Public Class MappingsGetAll_Result
    Inherits List(Of IMapping)

End Class
