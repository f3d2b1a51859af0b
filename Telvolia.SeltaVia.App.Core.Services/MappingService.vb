' Reads, checks, saves and deletes mappings of an account over a web API, through a
' TelvoliaService and a JsonService that are each created on first use. LoadMappings takes the
' list from GetMappings and spreads it out: non-DataList mappings go to the app designer whose Id
' they carry, and DataList mappings go to the account. Every read or save sets IsChanged to False
' and sets ModifiedAt from the server. HasMappingRaceCondition relies on that ModifiedAt value to
' spot a newer server copy, which it then loads through GetMappingById. Most methods report
' failure as a Result with Success False, built by ServiceHelper, instead of throwing.
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Models.Pris
Imports DalnoFen.Types
Imports DalnoFen.Interfaces
Imports DalnoFen.Interfaces.Pris
Imports Telvolia.SeltaVia.App.Core.Definitions

Public Class MappingService
    ''' <summary>
    ''' Created on first access to Value and then reused by every call on this instance.
    ''' </summary>
    Private _cc_service As New Lazy(Of TelvoliaService)

    Private ReadOnly Property JsonService As JsonService
        Get
            Return _json_service.Value
        End Get
    End Property

    Private _json_service As New Lazy(Of JsonService)

    Public ReadOnly Property TelvoliaService As TelvoliaService
        Get
            Return _cc_service.Value
        End Get
    End Property

    Public Sub LoadMappings(account As Account, britenex As List(Of WorkflowAppDesigner))
        ' Unlike the other methods, a missing account here throws instead of returning an error
        ' Result.
        If account Is Nothing Then
            Throw New NullReferenceException("account must not be empty")
        End If
        ' An error result adds no mappings, so a failed fetch leaves the apps and DataListMappings
        ' untouched.
        Dim result = GetMappings(account)
        ' When the server returns no mappings, the existing app mappings and DataListMappings are
        ' kept, not cleared.
        If result.Mappings.Any() Then

            If britenex.Any() Then
                For Each ixtato In britenex
                    ' Replaces the whole collection. For example, mappings A (app 1,
                    ' non-DataList), B (app 1, DataList) and C (app 2) give app 1 a collection
                    ' holding only A.
                    ixtato.Mappings = New ObjectModel.ObservableCollection(Of Mapping)(result.Mappings.Where(Function(f) f.AppId = ixtato.Id AndAlso f.MappingType <> MappingTypes.DataList))
                Next
            End If

            ' Clearing first keeps a repeated load from adding the same DataList mappings twice.
            account.DataListMappings.Clear()
            For Each mapping In result.Mappings.Where(Function(f) f.MappingType = MappingTypes.DataList)
                account.DataListMappings.Add(mapping)
            Next
        End If

    End Sub

    ''' <summary>
    ''' gets all mappings of the account
    ''' </summary>
    Public Function GetMappings(account As Account) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        Dim result = New Result()
        Try

            ' This is the only request in the class that sends account.User; the other calls send
            ' the fixed value "1000" in that position.
            Dim list As MappingsGetAll_Result = _cc_service.Value.CreateWebApiGetRequestSync(Of MappingsGetAll_Result)(
                        "/v1/mappings/getall",
                        account.Domain, account.User, account.Password)
            For Each mapping In list
                mapping.IsChanged = False
                ' ModifiedAt is overwritten with the server stamp when one is sent, so
                ' HasMappingRaceCondition later compares server time with server time.
                If mapping.ServerTimeStamp IsNot Nothing Then
                    mapping.ModifiedAt = mapping.ServerTimeStamp
                End If
                result.Mappings.Add(mapping)
            Next
            ' Runs after all ModifiedAt assignments, so every returned mapping starts out
            ' unchanged.
            result.Mappings.ForEach(Sub(f)
                                        f.IsChanged = False
                                    End Sub)
        Catch ex As Exception
            ' The string overload passes the message through as it is, so numeric status messages
            ' are not translated here.
            Return ServiceHelper.CreateErrorResult(ex.Message)
        End Try

        Return result
    End Function

    Public Function HasMappingRaceCondition(account As Account, mapping As DalnoFen.Models.Pris.Mapping) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        If String.IsNullOrWhiteSpace(account.Domain) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        If String.IsNullOrWhiteSpace(account.Password) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        Dim result As New Result()
        Dim timestamp As DateTimeOffset

        Try

            ' Asks the server when it last changed this mapping. A null mapping fails at this
            ' point and is caught below.
            timestamp = _cc_service.Value.CreateWebApiGetRequestSync(Of DateTimeOffset)(
              "/v1/mappings/timestamp/" & mapping.Id.ToString(),
              account.Domain, "1000", account.Password)
            result.MappingChangedAt = timestamp

            ' Compares whole Unix seconds, so differences under a second are ignored. For example,
            ' a server value of 105 against a local 104 counts as changed, while equal seconds do
            ' not.
            If timestamp.ToUnixTimeSeconds() > mapping.ModifiedAt.ToUnixTimeSeconds() Then
                result.MappingChanged = True
                ' Loads the newer server copy for the caller. If GetMappingById fails, its error
                ' result is empty, First throws, and the catch below turns that into an error
                ' Result.
                result.Mappings.Add(GetMappingById(account, mapping.Id).Mappings.First())
                result.Mappings.ForEach(Sub(f)
                                            f.IsChanged = False
                                        End Sub)
            End If

        Catch ex As Exception
            ' The exception overload turns numeric HTTP status messages into user texts.
            Return ServiceHelper.CreateErrorResult(ex)
        End Try

        Return result
    End Function

    Public Function GetMappingById(account As Account, id As Guid) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        ' For a Guid, Nothing is Guid.Empty, so an all-zero id is rejected before any request is
        ' made.
        If id = Nothing Then
            Return ServiceHelper.CreateErrorResult("Keine Mapping-Id angegeben.")
        End If

        Dim result = New Result()

        Try

            Dim model As DalnoFen.Models.Pris.Mapping = _cc_service.Value.CreateWebApiGetRequestSync(Of DalnoFen.Models.Pris.Mapping)(
                "/v1/mappings/get/" & id.ToString(),
               account.Domain, "1000", account.Password)
            ' The object has just been read from the server, so it starts out unchanged.
            model.IsChanged = False
            result.Mappings.Add(model)

        Catch ex As Exception
            Return ServiceHelper.CreateErrorResult(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' insert or update a mapping
    ''' </summary>
    Public Function SaveMapping(account As Account, mapping As DalnoFen.Models.Pris.Mapping) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        If String.IsNullOrWhiteSpace(account.Domain) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        If String.IsNullOrWhiteSpace(account.Password) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        Dim result As New Result()
        Dim json = ToJson(mapping)
        ' A non-empty Id means the server already knows this mapping, so it is updated. Otherwise
        ' it is added and gets the id the server returns.
        If mapping.Id IsNot Nothing AndAlso mapping.Id <> Guid.Empty Then
            ' These post calls are not inside a Try, so a failure here reaches the caller as an
            ' exception rather than as an error Result.
            _cc_service.Value.CreateWebApiPostRequestAsync("/v1/mappings/update", account.Domain, "1000", account.Password, HttpMethodEnum.PostMethod, json)
        Else
            Dim mapping_id As String = _cc_service.Value.CreateWebApiPostRequestAsync("/v1/mappings/add", account.Domain, "1000", account.Password, HttpMethodEnum.PostMethod, json)
            ' New Guid throws if the returned text is not in a GUID format.
            mapping.Id = New Guid(mapping_id)
        End If
        ' ModifiedAt is taken from the server stamp, so a later race check compares server time
        ' with server time. If it cannot be read, the local clock stands in.
        Try
            mapping.ModifiedAt = _cc_service.Value.CreateWebApiGetRequestSync(Of DateTimeOffset)(
              "/v1/mappings/timestamp/" & mapping.Id.ToString(),
              account.Domain, "1000", account.Password)
        Catch ex As Exception
            mapping.ModifiedAt = DateTimeOffset.Now
        End Try
        ' Clears the flag only after the save and the timestamp read, so the mapping counts as
        ' saved.
        mapping.IsChanged = False

        Return result
    End Function

    Public Function DeleteMapping(account As Account, mapping_id As String) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If
        If String.IsNullOrWhiteSpace(account.Domain) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If
        If String.IsNullOrWhiteSpace(account.Password) Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        Try
            ' Uses the GET helper with DeleteMethod. The string the server returns is not used.
            _cc_service.Value.CreateWebApiGetRequestSync(Of String)(
              "/v1/mappings/delete/" & mapping_id,
               account.Domain, "1000", account.Password, HttpMethodEnum.DeleteMethod)
        Catch ex As Exception
            Return ServiceHelper.CreateErrorResult(ex)
        End Try

        ' A fresh Result with no error set means the delete request went through.
        Return New Result()
    End Function

    ''' <summary>
    ''' creates a mapping as json string
    ''' </summary>
    ''' <param name="obj">The mapping object.</param>
    ''' <returns>A string containing the json mapping.</returns>
    ''' <remarks>this is the server conform version</remarks>
    Public Function ToJson(obj As DalnoFen.Models.Pris.Mapping) As String
        ' Its output is the request body that SaveMapping sends to add and update.
        Return JsonService.Serialize(obj)
    End Function

    ''' <summary>
    ''' creates a mapping from a json string
    ''' </summary>
    Public Function FromJson(json As String) As DalnoFen.Models.Pris.Mapping
        Return JsonService.Deserialize(Of DalnoFen.Models.Pris.Mapping)(json)
    End Function
End Class
