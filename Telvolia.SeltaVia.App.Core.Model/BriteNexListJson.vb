Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.BriteNex

''' <summary>
''' Serializes as a "BriteNex" element with each entry named "App", under this namespace, for both the
''' XML and the data-contract serializer.
''' </summary>
<XmlRoot("BriteNex", [Namespace]:="https://devcenter.example/MetaApp"), XmlType([Namespace]:="https://devcenter.example/MetaApp")>
<CollectionDataContract(Name:="BriteNex", ItemName:="App")>
Public Class BriteNexListJson
    Inherits List(Of ICApp)
End Class
