Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App
Imports DalnoFen

Public Class JsonService
    ''' <summary>
    ''' One settings instance is shared by Serialize and Deserialize, so both directions use the
    ''' same serializer configuration.
    ''' </summary>
    Private ReadOnly _settings As JsonSerializerSettings = DesignerJson.CreateSettings()

    Public Function Serialize(Of T)(obj As T) As String
        Return JsonConvert.SerializeObject(obj, _settings)
    End Function

    Public Function Deserialize(Of T)(value As String) As T
        Return JsonConvert.DeserializeObject(Of T)(value, _settings)
    End Function

End Class
