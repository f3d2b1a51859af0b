' A list of IDomainUser items that XML serialization writes under a Users root.
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.Portal

<XmlRoot("Users", [Namespace]:="https://devteam.example/MetaApp"), _
XmlType([Namespace]:="https://devteam.example/MetaApp")> _
Public Class UsersGetAll_Result
    Inherits List(Of IDomainUser)

End Class
