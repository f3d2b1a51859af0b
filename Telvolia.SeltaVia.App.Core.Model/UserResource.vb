' Plain data classes with no behavior: user/domain and username/password pairs, a window layout,
' and an XML-shaped resource list. There each UserResource writes Type and ResourceId as
' attributes, and the collection writes a UserId attribute and one "Resource" element per item.
Imports System.Xml.Serialization

Public Class UserDomain
    Public Property User As String
    Public Property Domain As String
End Class
Public Class UserPass
    Public Property Username As String
    Public Property Password As String
End Class

Public Class UserResource
    <XmlAttribute()>
    Public Property Type As Integer = 0

    <XmlAttribute()>
    Public Property ResourceId As String
End Class

Public Class UserResourceCollection

    <XmlAttribute()>
    Public Property UserId As String

    <XmlElement("Resource")>
    Public Property Resources As List(Of UserResource)
End Class
Public Class WindowLayout
    Public Property Top As Integer
    Public Property Left As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    ''' <summary>
    ''' A new layout defaults to maximized and not minimized.
    ''' </summary>
    Public Property IsMaximized As Boolean = True
    Public Property IsMinimized As Boolean = False

End Class
