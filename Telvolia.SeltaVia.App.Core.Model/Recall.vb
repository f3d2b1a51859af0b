' Wraps an app id, serialized to XML as an AppId attribute.
Imports System.Xml.Serialization

Public Class Recall

    <XmlAttribute("AppId")>
    Public Property AppId As String

    Public Sub New()

    End Sub

    Public Sub New(app_id As String)

        Me.AppId = app_id

    End Sub

End Class
