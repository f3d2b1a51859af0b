Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class Group

#Region "Properties"

    ''' <summary>
    ''' Id alone is nullable; the timestamps always hold a value.
    ''' </summary>
    <JsonProperty("id")>
    Public Property Id As Guid?

    <JsonProperty("createdAt")>
    Public Property CreatedAt As DateTimeOffset

    <JsonProperty("modifiedAt")>
    Public Property ModifiedAt As DateTimeOffset

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("description")>
    Public Property Description As String

    ''' <summary>
    ''' Users and BriteNex start as empty lists, so a new Group serializes them as [] rather than
    ''' null.
    ''' </summary>
    <JsonProperty("users")>
    Public Property Users As New List(Of String)

    <JsonProperty("britenex")>
    Public Property BriteNex As New List(Of String)

#End Region


End Class
