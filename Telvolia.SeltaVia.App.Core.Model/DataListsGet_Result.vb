' Holds IDataList items in a list that serializes, through XML or data contracts, as DataLists
' with DataList elements.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.Designer

<XmlRoot("DataLists", [Namespace]:="https://devteam.example/MetaApp"), _
XmlType([Namespace]:="https://devteam.example/MetaApp"), _
CollectionDataContract(Name:="DataLists", ItemName:="DataList")> _
Public Class DataListsGet_Result
    Inherits List(Of IDataList)

End Class
