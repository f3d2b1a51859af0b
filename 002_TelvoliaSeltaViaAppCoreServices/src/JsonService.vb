Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App
Imports DalnoFen

Public Class JsonService
    Private ReadOnly _settings As New JsonSerializerSettings

    Public Sub New()
        _settings.ReferenceLoopHandling = ReferenceLoopHandling.Ignore
        _settings.NullValueHandling = NullValueHandling.Ignore

        _settings.Converters.Add(New DalnoFenWorkflowAppConverter)
        _settings.Converters.Add(New DalnoFenPageConverter)
        _settings.Converters.Add(New DalnoFenDataBindingConverter)
        _settings.Converters.Add(New DalnoFenFormControlConverter)
        _settings.Converters.Add(New DalnoFenValueConverter)
        _settings.Converters.Add(New DalnoFenResourceConverter)
        _settings.Converters.Add(New DalnoFenLayoutConverter)
        _settings.Converters.Add(New DalnoFenTextStyleConverter)
        _settings.Converters.Add(New DalnoFenVisibilityConditionConverter)
        _settings.Converters.Add(New DalnoFenConditionConverter)
        _settings.Converters.Add(New DalnoFenContractConverter)
        _settings.Converters.Add(New DalnoFenReportConverter)
        _settings.Converters.Add(New DalnoFenDataListConverter)
        _settings.Converters.Add(New DalnoFenColorSchemeConverter)
        _settings.Converters.Add(New DalnoFenMappingConverter)
        _settings.Converters.Add(New DalnoFenMapItemConverter)
        _settings.Converters.Add(New DalnoFenRelationConverter)
        _settings.Converters.Add(New DalnoFenStateMappingConverter)
        _settings.Converters.Add(New DalnoFenTableConverter)
        _settings.Converters.Add(New DalnoFenUserMappingConverter)
        _settings.Converters.Add(New DalnoFenTaskMappingConverter)
        _settings.Converters.Add(New DalnoFenTaskPropertyConverter)
        _settings.Converters.Add(New DalnoFenDoneItemConverter)
        _settings.Converters.Add(New DalnoFenDatabaseConverter)
        _settings.Converters.Add(New DalnoFenUserConverter)
        _settings.Converters.Add(New DalnoFenAddressConverter)
        _settings.Converters.Add(New DalnoFen.JsonConverter.ColorJsonConverter)
        _settings.Converters.Add(New DalnoFen.JsonConverter.DateTimeJsonConverter)
        _settings.Converters.Add(New DalnoFen.JsonConverter.StringGuidConverter)
        _settings.Converters.Add(New DalnoFen.JsonConverter.DecimalConverter)
    End Sub

    Public Function Serialize(Of T)(obj As T) As String
        Return JsonConvert.SerializeObject(obj, _settings)
    End Function

    Public Function Deserialize(Of T)(value As String) As T
        Return JsonConvert.DeserializeObject(Of T)(value, _settings)
    End Function

End Class
