' Wraps a remote portal's HTTP API for an app designer client. It logs in, reads contract data,
' and loads, saves, publishes and deletes apps, data lists, colour schemes and users. It also
' keeps a local database cache of apps in step with the portal. Most operations build a path and
' pass the account's domain and password to CreateWebApiGetRequestSync or
' CreateWebApiPostRequestAsync. Both first call SetWebApiProperties, which writes the credentials
' onto the default headers of the single HttpClient this instance owns. App loading compares
' portal timestamps with cached rows, fetches full app JSON only for changed or new ids, and
' raises Busy for each app.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Net.Http.Headers
Imports log4net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports System.Net.Http.Extensions.Compression.Core.Compressors
Imports System.Net.Http.Extensions.Compression.Core.Interfaces
Imports System.Net.Http.Extensions.Compression.Client
Imports System.Xml.Linq


''' <summary>
''' Each instance owns its own HttpClient, its own lazily created helper services and its own list
''' of built-in colour schemes. Nothing except the logger and the base address is shared between
''' instances.
''' </summary>
Public Class TelvoliaService

    ''' <summary>
    ''' Raised by SaveApp after a successful add, carrying the id the portal returned for the new
    ''' app.
    ''' </summary>
    Public Event AppCreated(id As Guid?)
    ''' <summary>
    ''' Raised by SaveApp after an update request has returned, carrying the id of the saved app.
    ''' </summary>
    Public Event AppUpdated(id As Guid?)
    ''' <summary>
    ''' Raised once per app handled by GetApps, and by the App branch of GetSpecialPackages after an
    ''' app or template is stored. The message text says whether the app was loaded, updated, added
    ''' or left unchanged.
    ''' </summary>
    Public Event Busy(message As String)

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(TelvoliaService))

    ''' <summary>
    ''' The three helper services are created on first access through the matching read-only
    ''' properties. A service that is never used is never constructed.
    ''' </summary>
    Private _app_service As New Lazy(Of AppService)
    Private _json_service As New Lazy(Of JsonService)
    Private _db_service As New Lazy(Of DatabaseService)
    ''' <summary>
    ''' The portal address, read once from the environment variable TELVOLIA_PORTAL_BASE_URI when it is set.
    ''' </summary>
    Private Shared ReadOnly BASEADDRESSWEBAPI As String = If(Environment.GetEnvironmentVariable("TELVOLIA_PORTAL_BASE_URI"), "https://api.portal.example/v2")
    ''' <summary>
    ''' Created once in the constructor. Its default request headers are rewritten before every
    ''' request, so each call carries the credentials passed to the most recent helper call.
    ''' </summary>
    Private _client As HttpClient
    ''' <summary>
    ''' Filled in the constructor in the order blue, gray, green, dark, and handed to
    ''' AppService.SetAppColor every time an app is prepared for the caller.
    ''' </summary>
    Private _color_scheme_list As New List(Of ColorScheme)

    Public ReadOnly Property JsonService As JsonService
        Get

            Return _json_service.Value

        End Get
    End Property

    Public ReadOnly Property AppService As AppService
        Get

            Return _app_service.Value

        End Get
    End Property

    Public ReadOnly Property DatabaseService As DatabaseService
        Get

            Return _db_service.Value

        End Get
    End Property

    ''' <summary>
    ''' Fetches the contract for the account's domain and copies its limits and flags into
    ''' account.Configuration. A failed request is logged and returned as an error result, and in
    ''' that case the configuration is left untouched.
    ''' </summary>
    Public Function LoadContractInfo(ByRef account As Account) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult(New NullReferenceException("account not set"))

        End If

        Dim contract As Contract

        Try

            contract = CreateWebApiGetRequestSync(Of Contract)("/v1/contracts/get", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

        Catch ex As Exception

            _logger.Error("Exception", ex)

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        ' These assignments run only after the request has returned, so the configuration is never
        ' partly updated by a request that failed.
        account.Configuration.Package = contract.PackageName
        account.Configuration.StartDate = contract.StartDate
        account.Configuration.PaymentPeriod = contract.Period
        account.Configuration.NextPeriodDate = contract.NextPeriodDate
        account.Configuration.Retention = contract.Retention
        account.Configuration.Space = CInt(contract.MaxSpace)
        account.Configuration.Apps = contract.MaxBriteNex
        account.Configuration.Users = contract.MaxUsers
        account.Configuration.DataLists = contract.MaxDataLists
        account.Configuration.IsTestPackage = contract.IsTestPackage
        account.Configuration.TemplateId = contract.TemplateId

        ' Clearing first makes the feature list mirror the contract exactly, so features dropped
        ' from the contract disappear locally.
        account.Configuration.Features.Clear()

        ' The Contains check collapses duplicate entries in the contract. For example, features A,
        ' B, A end up as A, B, with the order of first appearance kept.
        For Each item In contract.Features

            If Not account.Configuration.Features.Contains(item) Then

                account.Configuration.Features.Add(item)

            End If

        Next

        Return New Result

    End Function

    ''' <summary>
    ''' Splits at the first '@'. For "x@y", User becomes "x" and Domain becomes "y". Later '@'
    ''' characters stay inside Domain. Without an '@', the whole string becomes Domain and User
    ''' keeps its default. A blank or null input returns an empty UserDomain.
    ''' </summary>
    Private Function GetUserDomainFromAccount(username As String) As UserDomain

        Dim result As New UserDomain

        If String.IsNullOrWhiteSpace(username) Then

            Return result

        End If

        If username.Contains("@") Then

            result.User = username.Substring(0, username.IndexOf("@"))
            result.Domain = username.Substring(username.IndexOf("@") + 1)

        Else

            result.Domain = username

        End If

        Return result

    End Function

    ''' <summary>
    ''' Checks credentials by requesting the user list. A manual login uses the DomainLogin and
    ''' PasswordLogin fields. An automatic login reuses the Domain and Password stored by an earlier
    ''' successful manual login. On success the users are returned in res.Users.
    ''' </summary>
    Public Function Login(ByRef account As Account, auto_login As Boolean) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("no account model")

        Else

            Dim result As Core.Model.UsersGetAll_Result

            Try

                ' Trimming happens before the request, so stray spaces typed around the
                ' credentials do not make the login fail. The trimmed values stay in the login
                ' fields even if the request fails.
                If Not auto_login Then

                    If Not String.IsNullOrWhiteSpace(account.DomainLogin) Then

                        account.DomainLogin = account.DomainLogin.Trim()

                    End If

                    If Not String.IsNullOrWhiteSpace(account.PasswordLogin) Then

                        account.PasswordLogin = account.PasswordLogin.Trim()

                    End If

                    ' Only the part after '@' is sent as the domain. SetWebApiProperties applies
                    ' the same split again, which leaves a value without '@' unchanged.
                    result = CreateWebApiGetRequestSync(Of Core.Model.UsersGetAll_Result)("/v1/users/getall", GetUserDomainFromAccount(account.DomainLogin).Domain, 1000, account.PasswordLogin, Core.Definitions.HttpMethodEnum.GetMethod)

                Else

                    result = CreateWebApiGetRequestSync(Of Core.Model.UsersGetAll_Result)("/v1/users/getall", GetUserDomainFromAccount(account.Domain).Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                End If

            Catch ex As Exception

                _logger.Error("Exception", ex)

                Return ServiceHelper.CreateErrorResult(ex)

            End Try

            ' Reached only when the request did not throw. The login fields are promoted to the
            ' stored Domain and Password, which automatic logins and every other method read, and
            ' are then cleared. A failed login leaves the stored credentials as they were.
            If Not auto_login Then

                account.Domain = account.DomainLogin
                account.Password = account.PasswordLogin
                account.DomainLogin = ""
                account.PasswordLogin = ""

            End If

            ' Each item of the portal result is added to a fresh list, which requires the items to
            ' be assignable to User.
            Dim res As New Result
            res.Users = New List(Of User)

            For Each item In result

                res.Users.Add(item)

            Next

            Return res

        End If

    End Function

    ''' <summary>
    ''' Prepares the built-in colour schemes and a client that asks for JSON and for gzip or deflate
    ''' compressed responses. The compression handler decompresses those responses before the
    ''' helpers read the body.
    ''' </summary>
    Public Sub New()

        _color_scheme_list.Add(New ColorSchemeBlue)
        _color_scheme_list.Add(New ColorSchemeGray)
        _color_scheme_list.Add(New ColorSchemeGreen)
        _color_scheme_list.Add(New ColorSchemeDark)

        _client = New HttpClient(New ClientCompressionHandler(New ICompressor() {New GZipCompressor(), New DeflateCompressor()}))
        _client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("gzip"))
        _client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("deflate"))
        ' The base address is set, but the request helpers pass an absolute URI built by
        ' concatenating BASEADDRESSWEBAPI with the path. Paths therefore start with '/'.
        _client.BaseAddress = New Uri(BASEADDRESSWEBAPI)
        _client.DefaultRequestHeaders.Accept.Clear()
        _client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

    End Sub

    ''' <summary>
    ''' Loads demo packages, or business template packages when template is True, either as apps or
    ''' as data lists. The account must have domain and password set. For templates, the account's
    ''' TemplateId is appended to every request as a query parameter.
    ''' </summary>
    Public Function GetSpecialPackages(account As Account, types As SpecialPackagesTypeEnum, Optional template As Boolean = False) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("no account model")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("no domain")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("no password")

        End If

        Dim result As New Result

        ' Requesting templates for an account without a TemplateId is not an error. It returns an
        ' empty, successful result without contacting the portal.
        If (template AndAlso String.IsNullOrWhiteSpace(account.Configuration.TemplateId)) Then

            Return result

        End If

        Select Case types

            Case SpecialPackagesTypeEnum.App

                Try

                    Dim apps_list As New List(Of DbApp)

                    ' The local cache keeps template apps and demo apps in separate lists, and the
                    ' template flag decides which one is compared with the portal.
                    If template Then

                        apps_list = DatabaseService.GetAppsSyncTemplateList(account.FullUsername)

                    Else

                        apps_list = DatabaseService.GetAppsSyncDemoList(account.FullUsername)

                    End If

                    ' With an empty cache, every template is downloaded in full in one request and
                    ' stored. Otherwise only a listing is fetched, and full apps are downloaded
                    ' one by one where needed.
                    If Not apps_list.Any() Then

                        ' IIf evaluates both branches, which is harmless here because both are
                        ' plain string expressions. With template False the path has no query
                        ' part.
                        Dim web_result = CreateWebApiGetRequestSync(Of BriteNexListJson)("/v1/britenex/templates" & IIf(template, "/?template=" & account.Configuration.TemplateId, ""), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                        For Each item In web_result

                            ' Each item has its own Try with an empty Catch. One app that fails to
                            ' convert, serialise or store is skipped, and the remaining templates
                            ' still load.
                            Try

                                Dim tmp_app = CType(item, WorkflowAppDesigner)

                                AppService.SetAppFields(tmp_app)
                                AppService.SetAppColor(tmp_app, _color_scheme_list)
                                ' Changes are reset before the app is added and again after
                                ' ToJson. Whatever ToJson marks on the object is also cleared, so
                                ' the caller receives an app with no pending changes.
                                tmp_app.ResetUnsavedChanges()
                                result.Apps.Add(tmp_app)

                                Dim json = AppService.ToJson(tmp_app)

                                tmp_app.ResetUnsavedChanges()

                                ' The cache row is flagged as demo when template is False and as
                                ' business template when it is True. These are the same flags the
                                ' DbApp entries below carry.
                                DatabaseService.AddOrUpdateApp(tmp_app.Id.Value, tmp_app.Name, tmp_app.ModifiedAt, json, Not template, template, account.FullUsername)

                                RaiseEvent Busy("Vorlage " & tmp_app.Name & " erfolgreich geladen.")

                            Catch ex As Exception

                            End Try

                        Next

                    Else

                        ' The listing supplies ids and ModifiedAt values. These are compared with
                        ' cached rows to decide per app whether to download, reuse or add.
                        Dim web_result = CreateWebApiGetRequestSync(Of BriteNexListJson)("/v1/britenex/listtemplates" & IIf(template, "/?template=" & account.Configuration.TemplateId, ""), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                        For Each item In web_result

                            Dim db_app = apps_list.Where(Function(f) f.Id = item.Id.Value).FirstOrDefault()

                            If db_app IsNot Nothing Then

                                ' Any difference in ModifiedAt, older or newer, triggers a full
                                ' download of that template. Equal timestamps mean the cached JSON
                                ' is reused without a request.
                                If db_app.ModifiedAt <> item.ModifiedAt Then

                                    ' The full template is fetched as the interface type and cast
                                    ' to WorkflowAppDesigner. This relies on the JSON service
                                    ' producing that concrete type.
                                    Dim tmp_app = CType(CreateWebApiGetRequestSync(Of DalnoFen.Interfaces.BriteNex.ICApp)("/v1/britenex/gettemplate/" & item.Id.Value.ToString() & IIf(template, "/?template=" & account.Configuration.TemplateId, ""), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod), WorkflowAppDesigner)

                                    db_app.ModifiedAt = tmp_app.ModifiedAt
                                    db_app.Name = tmp_app.Name

                                    AppService.SetAppFields(tmp_app)
                                    AppService.SetAppColor(tmp_app, _color_scheme_list)

                                    Dim json = AppService.ToJson(tmp_app)

                                    tmp_app.ResetUnsavedChanges()
                                    result.Apps.Add(tmp_app)
                                    db_app.Json = json

                                    DatabaseService.AddOrUpdateApp(tmp_app.Id.Value, tmp_app.Name, tmp_app.ModifiedAt, json, Not template, template, account.FullUsername)

                                    RaiseEvent Busy("Vorlage " & tmp_app.Name & " erfolgreich aktualisiert.")

                                Else

                                    ' Unchanged template: it is rebuilt from the cached JSON and
                                    ' gets the same field and colour preparation as a downloaded
                                    ' one, but nothing is written back to the database.
                                    Dim tmp_app = CType(JsonService.Deserialize(Of DalnoFen.Interfaces.BriteNex.ICApp)(db_app.Json), WorkflowAppDesigner)

                                    AppService.SetAppFields(tmp_app)
                                    AppService.SetAppColor(tmp_app, _color_scheme_list)

                                    tmp_app.ResetUnsavedChanges()
                                    result.Apps.Add(tmp_app)

                                    RaiseEvent Busy("Vorlage " & tmp_app.Name & " unverändert.")

                                End If

                            Else

                                ' An id on the portal that is not in the cache is downloaded in
                                ' full, then added both to the in-memory list and to the database.
                                Dim tmp_app = CType(CreateWebApiGetRequestSync(Of DalnoFen.Interfaces.BriteNex.ICApp)("/v1/britenex/gettemplate/" & item.Id.Value.ToString() & IIf(template, "/?template=" & account.Configuration.TemplateId, ""), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod), WorkflowAppDesigner)

                                Dim db_entry As New DbApp With {.Id = tmp_app.Id.Value, .ModifiedAt = tmp_app.ModifiedAt, .Name = tmp_app.Name, .IsDemo = Not template, .IsBusiness = template}

                                apps_list.Add(db_entry)

                                AppService.SetAppFields(tmp_app)
                                AppService.SetAppColor(tmp_app, _color_scheme_list)

                                Dim json = AppService.ToJson(tmp_app)

                                tmp_app.ResetUnsavedChanges()
                                result.Apps.Add(tmp_app)

                                db_entry.Json = json

                                DatabaseService.AddOrUpdateApp(tmp_app.Id.Value, tmp_app.Name, tmp_app.ModifiedAt, json, Not template, template, account.FullUsername)

                                RaiseEvent Busy("Vorlage " & tmp_app.Name & " erfolgreich hinzugefügt.")

                            End If

                        Next

                        ' Drops entries whose ids are absent from the portal listing. This acts on
                        ' the in-memory list only, which is not used after this point.
                        apps_list.RemoveAll(Function(c) (Not web_result.Select(Function(x) x.Id.Value).Contains(c.Id)))

                    End If

                    If result.Apps.Any() Then

                        ' Apps from all three paths are sorted by name, so the order does not
                        ' depend on the portal's order or on which path produced them.
                        result.Apps = result.Apps.OrderBy(Function(f) f.Name).ToList

                    End If

                Catch ex As Exception

                    ' Unlike the empty-cache loop, the comparison loop has no per-item Try. Any
                    ' failure while refreshing templates aborts the whole call with an error
                    ' result.
                    Return ServiceHelper.CreateErrorResult(ex)

                End Try

            Case SpecialPackagesTypeEnum.DataLists

                Try

                    Dim web_result = CreateWebApiGetRequestSync(Of DataListsGet_Result)("/v1/datalists/templates" & IIf(template, "/?template=" & account.Configuration.TemplateId, ""), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                    For Each item In web_result

                        ' Each portal data list is cast to DataList and flagged as a demo list or
                        ' a template list. Exactly one of the two flags is set, depending on
                        ' template.
                        Dim tmp_item = CType(item, DataList)

                        If Not template Then

                            tmp_item.IsDemoList = True

                        End If

                        If template Then

                            tmp_item.IsTemplateList = True

                        End If

                        result.DataLists.Add(tmp_item)

                    Next

                Catch ex As Exception

                    Return ServiceHelper.CreateErrorResult(ex)

                End Try

            ' Any enum value other than App or DataLists returns an error result without a
            ' request.
            Case Else

                Return ServiceHelper.CreateErrorResult("Invalid special type")

        End Select

        Return result

    End Function

    ''' <summary>
    ''' Returns the users the portal associates with the given app id. Any failure becomes an error
    ''' result.
    ''' </summary>
    Public Function GetUsersByAppId(account As Account, app_id As Guid) As Result


        Dim result As New Result

        Try

            Dim web_result = CreateWebApiGetRequestSync(Of UsersGetAll_Result)("/v1/britenex/users/" & app_id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            result.Users = New List(Of User)

            For Each item In web_result

                result.Users.Add(item)

            Next

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the group list as the portal delivers it. The request has no Try here, so request or
    ''' deserialisation failures reach the caller as exceptions.
    ''' </summary>
    Public Function GetGroups(account As Account) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("no account model")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("no domain")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("no password")

        End If

        Dim result As New Result

        Dim web_result = CreateWebApiGetRequestSync(Of GroupList)("/v1/groups/getall", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

        result.Groups = web_result

        Return result

    End Function

    ''' <summary>
    ''' Loads all apps of the account and keeps the local cache in step. An empty cache triggers one
    ''' full download of every app. Otherwise a listing is compared with the cached ModifiedAt
    ''' values, and only changed or new apps are downloaded.
    ''' </summary>
    Public Function GetApps(account As Account) As Result


        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("no account model")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("no domain")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("no password")

        End If

        Dim result As New Result

        ' Rows are looked up by the account's full username, so different users on one machine
        ' keep separate caches.
        Dim apps_sync_list = DatabaseService.GetAppSyncList(account.FullUsername)

        If apps_sync_list.Count = 0 Then

            _logger.Info("Loading apps from portal. empty local database.")

            Dim web_result = CreateWebApiGetRequestSync(Of BriteNexListJson)("/v1/britenex/getall", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            ' Full download path for an empty cache. Each app is prepared, serialised, stored and
            ' reported through Busy.
            For Each app As DalnoFen.Interfaces.BriteNex.ICApp In web_result

                Dim item = CType(app, WorkflowAppDesigner)

                ' Per-app failures are logged with the app's id, or its name when the id is
                ' missing, and skipped. The other apps still load.
                Try

                    AppService.SetAppFields(item)
                    AppService.SetAppColor(item, _color_scheme_list)

                    Dim json = AppService.ToJson(item)

                    item.ResetUnsavedChanges()

                    ' Size is the character count of the serialised JSON, not a byte count.
                    ' ReadableSize can format it for display.
                    item.Size = json.Length

                    result.Apps.Add(item)

                    ' Regular apps are stored with both the demo flag and the business flag False,
                    ' which keeps them apart from the template rows written by GetSpecialPackages.
                    DatabaseService.AddOrUpdateApp(item.Id.Value, item.Name, item.ModifiedAt, json, False, False, account.FullUsername)

                    RaiseEvent Busy(item.Name & " erfolgreich geladen.")

                Catch ex As Exception

                    _logger.Error("Exception while parsing app => " & If(item.Id.HasValue, item.Id.Value.ToString(), item.Name), ex)

                End Try

            Next

        Else

            _logger.Info("Refreshing apps from portal. local database has entries.")

            ' This path has neither an outer nor a per-item Try. A failing request or
            ' deserialisation stops the refresh and reaches the caller as an exception.
            Dim web_result = CreateWebApiGetRequestSync(Of BriteNexListJson)("/v1/britenex/listall", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            For Each item In web_result

                Dim db_app = apps_sync_list.Where(Function(f) f.Id = item.Id.Value).FirstOrDefault()

                If db_app IsNot Nothing Then

                    ' Timestamps are compared for exact equality, so any difference, including an
                    ' older portal value, causes a fresh download that replaces the cached JSON.
                    If db_app.ModifiedAt <> item.ModifiedAt Then

                        Dim tmp_app = CType(CreateWebApiGetRequestSync(Of DalnoFen.Interfaces.BriteNex.ICApp)("/v1/britenex/get/" & item.Id.Value.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod), WorkflowAppDesigner)

                        db_app.ModifiedAt = tmp_app.ModifiedAt
                        db_app.Name = tmp_app.Name

                        AppService.SetAppFields(tmp_app)
                        AppService.SetAppColor(tmp_app, _color_scheme_list)

                        Dim json = AppService.ToJson(tmp_app)

                        tmp_app.ResetUnsavedChanges()
                        tmp_app.Size = json.Length

                        result.Apps.Add(tmp_app)
                        db_app.Json = json

                        DatabaseService.AddOrUpdateApp(tmp_app.Id.Value, tmp_app.Name, tmp_app.ModifiedAt, json, False, False, account.FullUsername)

                        RaiseEvent Busy(tmp_app.Name & " erfolgreich aktualisiert.")

                    Else

                        ' Unchanged app: it is rebuilt from the cached JSON and its size is taken
                        ' from that JSON's length, so no request is made for it.
                        Dim tmp_app = CType(JsonService.Deserialize(Of DalnoFen.Interfaces.BriteNex.ICApp)(db_app.Json), WorkflowAppDesigner)

                        AppService.SetAppFields(tmp_app)
                        AppService.SetAppColor(tmp_app, _color_scheme_list)

                        tmp_app.ResetUnsavedChanges()
                        tmp_app.Size = db_app.Json.Length
                        result.Apps.Add(tmp_app)

                        RaiseEvent Busy(tmp_app.Name & " unverändert.")

                    End If

                Else

                    ' The app is on the portal but not in the cache. It is fetched in full and
                    ' both cached and returned.
                    Dim tmp_app = CType(CreateWebApiGetRequestSync(Of DalnoFen.Interfaces.BriteNex.ICApp)("/v1/britenex/get/" & item.Id.Value.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod), WorkflowAppDesigner)

                    Dim db_entry As New DbApp With {.Id = tmp_app.Id.Value, .ModifiedAt = tmp_app.ModifiedAt, .Name = tmp_app.Name}

                    apps_sync_list.Add(db_entry)

                    AppService.SetAppFields(tmp_app)
                    AppService.SetAppColor(tmp_app, _color_scheme_list)

                    Dim json = AppService.ToJson(tmp_app)

                    tmp_app.ResetUnsavedChanges()
                    tmp_app.Size = json.Length
                    result.Apps.Add(tmp_app)

                    db_entry.Json = json

                    DatabaseService.AddOrUpdateApp(tmp_app.Id.Value, tmp_app.Name, tmp_app.ModifiedAt, json, False, False, account.FullUsername)

                    RaiseEvent Busy(tmp_app.Name & " erfolgreich hinzugefügt.")

                End If

            Next

            ' Prunes the in-memory list to ids the portal still lists. Rows of apps deleted on the
            ' portal are not removed from the database by this statement.
            apps_sync_list.RemoveAll(Function(c) (Not web_result.Select(Function(x) x.Id.Value).Contains(c.Id)))

        End If

        ' The sorted list is returned whichever path filled it. An account with no apps gets an
        ' empty, successful result.
        If result.Apps.Any() Then

            result.Apps = result.Apps.OrderBy(Function(f) f.Name).ToList

        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns all data lists of the account. A failure becomes an error result built from the
    ''' exception's message only, not from the exception object.
    ''' </summary>
    Public Function GetDataLists(account As Account) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("no account model")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("no domain")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("no password")

        End If

        Dim result As New Result

        Try

            Dim web_result = CreateWebApiGetRequestSync(Of DataListsGet_Result)("/v1/datalists/getall", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            For Each item In web_result

                result.DataLists.Add(item)

            Next

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex.Message)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Loads the account's own colour schemes from the portal. Each is flagged as custom to set it
    ''' apart from the four built-in schemes in _color_scheme_list.
    ''' </summary>
    Public Function GetColorSchemes(account As Account) As Result


        Dim result As New Result

        Try

            Dim web_result = CreateWebApiGetRequestSync(Of ColorSchemesGet_Result)("/v1/colorschemes/getall", account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            For Each item In web_result

                Dim tmp_item = CType(item, ColorScheme)

                tmp_item.IsCustomScheme = True
                result.ColorSchemes.Add(tmp_item)

            Next

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex.Message)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Recalls the app from every user in account.Users by joining their ids with ", " and passing
    ''' them to the overload below. An account without users yields an empty string and so no
    ''' request.
    ''' </summary>
    Public Function RecallApp(account As Account, app As WorkflowAppDesigner)

        Return RecallApp(account, app, String.Join(", ", account.Users.Select(Function(f) f.Id).ToArray()))

    End Function

    Public Function RecallApp(account As Account, app As WorkflowAppDesigner, recipients As String) As Result

        Try

            ' With no recipients the call succeeds without contacting the portal.
            If String.IsNullOrWhiteSpace(recipients) Then

                Return New Result

            End If

            ' The recipients string is put into the URL path as it is. The response body is read
            ' but discarded, so only request failures matter here.
            CreateWebApiGetRequestSync(Of String)(String.Format("/v1/britenex/recall/{0}/{1}", app.Id, recipients), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            Return New Result

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

    End Function

    ''' <summary>
    ''' Same shape as RecallApp: a blank users string succeeds without a request, otherwise the app
    ''' id and the users go into the publish path.
    ''' </summary>
    Public Function PublishApp(account As Account, app As WorkflowAppDesigner, users As String) As Result

        Try

            If String.IsNullOrWhiteSpace(users) Then

                Return New Result

            End If

            CreateWebApiGetRequestSync(Of String)(String.Format("/v1/britenex/publish/{0}/{1}", app.Id, users), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            Return New Result

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

    End Function

    ''' <summary>
    ''' Uploads a data list as new or as an update and then copies the portal's timestamp into the
    ''' list. HasDataListRaceCondition later compares against that timestamp.
    ''' </summary>
    Public Function SaveDataList(account As Account, data As DataList, create As Boolean) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Try

            ' Items without an id, or with the empty Guid, get a new Guid before upload, so every
            ' item reaches the portal with an id. This also changes the caller's objects.
            For Each item In data.Items

                If item.Id Is Nothing OrElse item.Id.Value = Guid.Empty Then

                    item.Id = Guid.NewGuid()

                End If

            Next

            If create Then

                ' The add request returns the new id as its body. New Guid throws on a body that
                ' is not a Guid, and the surrounding Try turns that into an error result.
                Dim new_id = CreateWebApiPostRequestAsync("/v1/datalists/add", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, data)

                data.Id = New Guid(new_id)

                Try

                    ' Using the portal's timestamp rather than the local clock keeps ModifiedAt
                    ' comparable with the server value that HasDataListRaceCondition reads later.
                    Dim web_result = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/datalists/timestamp/" & data.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                    data.CreatedAt = web_result
                    data.ModifiedAt = web_result

                Catch ex As Exception

                    ' When the timestamp cannot be fetched, the local clock stands in for both
                    ' values. The save still counts as successful.
                    data.CreatedAt = DateTimeOffset.Now
                    data.ModifiedAt = data.CreatedAt

                End Try

            Else

                ' Update path: the id is kept, and only ModifiedAt is refreshed from the portal,
                ' with the local clock as fallback.
                CreateWebApiPostRequestAsync("/v1/datalists/update", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, data)

                Try

                    Dim web_result = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/datalists/timestamp/" & data.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                    data.ModifiedAt = web_result

                Catch ex As Exception

                    data.ModifiedAt = DateTimeOffset.Now

                End Try

            End If


        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Uploads a colour scheme as new or as an update. The id of a new scheme comes from the
    ''' portal's response.
    ''' </summary>
    Public Function SaveColorScheme(account As Account, scheme As ColorScheme, create As Boolean) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Try

            If create Then

                ' The id is cleared before the add request, so any id the scheme carried is not
                ' sent as if it were an existing one.
                scheme.Id = Guid.Empty
                Dim new_id = CreateWebApiPostRequestAsync("/v1/colorschemes/add", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, scheme)
                scheme.Id = New Guid(new_id)

            Else

                CreateWebApiPostRequestAsync("/v1/colorschemes/update", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, scheme)
                ' Updates take ModifiedAt from the local clock, because no portal timestamp is
                ' requested for colour schemes.
                scheme.ModifiedAt = DateTimeOffset.Now

            End If

        Catch ex As Exception


            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Makes sure the app carries both an icon resource and a logo resource with a non-empty value
    ''' before it is saved. Missing entries are added with the defaults from Core.Model.Resources.
    ''' </summary>
    Private Sub ValidateApp(ByRef app As WorkflowAppDesigner)

        ' With no resources at all, both defaults are added directly, skipping the lookups below.
        If Not app.Resources.Any() Then

            app.Resources.Add(New ResourceJson() With {.FileFormat = CStr(1), .Key = "Resource.Icon", .Value = Core.Model.Resources.GetDefaultIcon()})
            app.Resources.Add(New ResourceJson() With {.FileFormat = CStr(1), .Key = "Resource.Logo", .Value = Core.Model.Resources.GetDefaultLogo()})

        Else

            ' Only the first resource with the icon key is checked. An entry that exists but is
            ' empty or null has its value replaced in place rather than a second entry being
            ' added.
            Dim icon As DalnoFen.Interfaces.BriteNex.IResource = app.Resources.Where(Function(f) f.Key = "Resource.Icon").FirstOrDefault()

            If icon Is Nothing OrElse icon.Value Is Nothing OrElse icon.Value.Length = 0 Then

                If icon Is Nothing Then

                    app.Resources.Add(New ResourceJson() With {.FileFormat = CStr(1), .Key = "Resource.Icon", .Value = Core.Model.Resources.GetDefaultIcon()})

                Else

                    icon.Value = Core.Model.Resources.GetDefaultIcon()

                End If

            End If

            ' Same rule for the logo: add the default if it is missing, fill it if it is empty,
            ' leave it alone if it has content.
            Dim logo As DalnoFen.Interfaces.BriteNex.IResource = app.Resources.Where(Function(f) f.Key = "Resource.Logo").FirstOrDefault()

            If logo Is Nothing OrElse logo.Value Is Nothing OrElse logo.Value.Length = 0 Then

                If logo Is Nothing Then

                    app.Resources.Add(New ResourceJson() With {.FileFormat = CStr(1), .Key = "Resource.Logo", .Value = Core.Model.Resources.GetDefaultLogo()})

                Else

                    logo.Value = Core.Model.Resources.GetDefaultLogo()

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Fetches one data list by id. The account must be non-null and the id must not be the empty
    ''' Guid.
    ''' </summary>
    Public Function GetDataListById(account As Account, id As Guid) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf id = Guid.Empty Then

            Return ServiceHelper.CreateErrorResult("Keine DataList-Id angegeben.")

        End If

        Dim result As New Result

        Try

            Dim dl = CreateWebApiGetRequestSync(Of DataList)("/v1/datalists/get/" & id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            ' Marks the freshly loaded list as unchanged, so it does not count as edited just
            ' because its properties were set while loading.
            dl.IsChanged = False

            result.DataLists.Add(dl)

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Fetches one app by id, deserialised straight into WorkflowAppDesigner, and prepares it the
    ''' same way GetApps does. Size is not set on this path.
    ''' </summary>
    Public Function GetAppById(account As Account, id As Guid) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf id = Guid.Empty Then

            Return ServiceHelper.CreateErrorResult("Keine App-Id angegeben.")

        End If

        Dim result As New Result

        Try

            Dim app = CreateWebApiGetRequestSync(Of WorkflowAppDesigner)("/v1/britenex/get/" & id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            AppService.SetAppFields(app)
            AppService.SetAppColor(app, _color_scheme_list)

            app.ResetUnsavedChanges()

            result.Apps.Add(app)

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Checks whether the portal's copy of the data list is newer than the local one. When it is,
    ''' the result is flagged and carries the freshly loaded portal version.
    ''' </summary>
    Public Function HasDataListRaceCondition(account As Account, datalist As DataList) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Dim result As New Result

        Try

            Dim timestamp = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/datalists/timestamp/" & datalist.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            ' The comparison uses whole Unix seconds, so sub-second differences are ignored. Local
            ' 100.1 s against server 100.9 s gives 100 against 100, which is not changed. Server
            ' 101.0 s gives 101 against 100, which triggers a reload. Only a newer server time
            ' counts.
            If timestamp.ToUnixTimeSeconds() > datalist.ModifiedAt.ToUnixTimeSeconds() Then

                result.DataListChanged = True
                ' The reload goes through GetDataListById. If that call fails, First throws, and
                ' the outer Catch turns it into an error result.
                result.DataLists.Add(GetDataListById(account, datalist.Id.Value).DataLists.First())
                result.DataLists.ForEach(Sub(f) f.IsChanged = False)

            End If

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' The app counterpart of HasDataListRaceCondition. It uses the same whole-second comparison
    ''' and reloads through GetAppById when the portal is newer.
    ''' </summary>
    Public Function HasAppRaceCondition(account As Account, app As WorkflowAppDesigner) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Dim result As New Result

        Try

            Dim timestamp = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/britenex/timestamp/" & app.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

            ' The portal timestamp is returned whether or not the app changed, so a caller can
            ' record it either way.
            result.AppChangedAt = timestamp

            If timestamp.ToUnixTimeSeconds() > app.ModifiedAt.ToUnixTimeSeconds() Then

                result.AppChanged = True
                result.Apps.Add(GetAppById(account, app.Id.Value).Apps.First())

            End If

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Saves the app as new or as an update. It fills in default resources, serialises, uploads,
    ''' copies the portal timestamp and raises the matching event.
    ''' </summary>
    Public Function SaveApp(account As Account, ByRef app As WorkflowAppDesigner, create As Boolean) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        ' Validation runs before ToJson, so the default icon and logo become part of the uploaded
        ' JSON and the caller's app holds them too.
        ValidateApp(app)

        Dim json = AppService.ToJson(app)

        ' Size is updated from the JSON that is about to be sent, matching the character-count
        ' rule used in GetApps.
        app.Size = json.Length

        ' The add and update requests are not wrapped in a Try. Their failures, and a non-Guid id
        ' from the add response, reach the caller as exceptions, and no event is raised in that
        ' case.
        If create Then

            ' The JSON string is passed as content, so CreateWebApiPostRequestAsync sends it
            ' unchanged instead of serialising the app a second time.
            Dim new_id = CreateWebApiPostRequestAsync("/v1/britenex/add", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, json)

            app.Id = New Guid(new_id)

            Try

                Dim web_result = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/britenex/timestamp/" & app.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                app.CreatedAt = web_result
                app.ModifiedAt = web_result

            Catch ex As Exception

                app.CreatedAt = DateTime.Now
                app.ModifiedAt = app.CreatedAt

            End Try

            ' Raised only after the id and timestamps are set, so handlers see the final id.
            RaiseEvent AppCreated(app.Id)

        Else

            ' Update path: the app keeps its id, and ModifiedAt comes from the portal, with the
            ' local clock as fallback.
            CreateWebApiPostRequestAsync("/v1/britenex/update", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, json)

            Try

                Dim web_result = CreateWebApiGetRequestSync(Of DateTimeOffset)("/v1/britenex/timestamp/" & app.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.GetMethod)

                app.ModifiedAt = web_result

            Catch ex As Exception

                app.ModifiedAt = DateTime.Now

            End Try

            RaiseEvent AppUpdated(app.Id)

        End If

        Return New Result

    End Function

    ''' <summary>
    ''' Deletes the app on the portal with an HTTP DELETE sent through the GET helper, which accepts
    ''' GetMethod and DeleteMethod. The response body is ignored.
    ''' </summary>
    Public Function DeleteApp(account As Account, app As WorkflowAppDesigner) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Try

            CreateWebApiGetRequestSync(Of String)("/v1/britenex/delete/" & app.Id.ToString(), account.Domain, 1000, account.Password, Core.Definitions.HttpMethodEnum.DeleteMethod)

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Replaces the credential and client headers on the shared client before each request. Every
    ''' subsequent request made through _client carries these values until the next call.
    ''' </summary>
    Private Sub SetWebApiProperties(user As String, domain As String, password As String)

        ' Only the part after the first '@' of the domain argument is sent as the domain header.
        Dim user_domain = GetUserDomainFromAccount(domain)

        ' Each header is removed before it is added, because HttpHeaders.Add appends a further
        ' value to an existing name instead of replacing it.
        If _client.DefaultRequestHeaders.Contains("pellania_user") Then

            _client.DefaultRequestHeaders.Remove("pellania_user")

        End If

        If _client.DefaultRequestHeaders.Contains("pellania_domain") Then

            _client.DefaultRequestHeaders.Remove("pellania_domain")

        End If

        If _client.DefaultRequestHeaders.Contains("pellania_password") Then

            _client.DefaultRequestHeaders.Remove("pellania_password")

        End If


        If _client.DefaultRequestHeaders.Contains("pellania_client") Then

            _client.DefaultRequestHeaders.Remove("pellania_client")

        End If

        ' The user header receives whatever the callers pass as user. The methods in this class
        ' pass the literal 1000, as an Integer or as a String, and both end up as the same text.
        _client.DefaultRequestHeaders.Add("pellania_user", user)
        _client.DefaultRequestHeaders.Add("pellania_domain", user_domain.Domain)
        _client.DefaultRequestHeaders.Add("pellania_password", password)
        ' The program's product name and version, read without My.Application (not on every platform).
        Dim entry = If(Reflection.Assembly.GetEntryAssembly(), GetType(TelvoliaService).Assembly)
        ' The header value is the assembly name, a space, a hyphen, a space, and the assembly
        ' version.
        _client.DefaultRequestHeaders.Add("pellania_client", entry.GetName().Name & " - " & entry.GetName().Version.ToString())

    End Sub

    ''' <summary>
    ''' Sends content as JSON with PUT or POST, blocking on each task's Result. It returns the
    ''' response body with all double quotes removed, or an empty string when the body is blank.
    ''' </summary>
    Public Function CreateWebApiPostRequestAsync(path As String, domain As String, user As String, password As String, method As Core.Definitions.HttpMethodEnum, content As Object) As String

        'path: {controller}/{method}/{p1}/{p2}

        SetWebApiProperties(user, domain, password)

        Dim response As HttpResponseMessage = Nothing
        Dim json As String = String.Empty

        ' A String is taken as already serialised JSON. Any other object goes through
        ' JsonService.Serialize.
        If TypeOf content Is String Then

            json = CStr(content)

        Else

            json = JsonService.Serialize(content)

        End If

        Dim http_content As HttpContent = New StringContent(json, System.Text.Encoding.UTF8, "application/json")

        ' Only PutMethod and PostMethod are handled here. Any other value throws before a request
        ' is sent.
        Select Case method

            Case Core.Definitions.HttpMethodEnum.PutMethod

                response = _client.PutAsync(BASEADDRESSWEBAPI & path, http_content).Result

            Case Core.Definitions.HttpMethodEnum.PostMethod

                response = _client.PostAsync(BASEADDRESSWEBAPI & path, http_content).Result

            Case Else

                Throw New Exception("invalid http method. only get or delete is allowed.")

        End Select

        ' On a non-success status, a non-empty body is parsed as XML and its text becomes the
        ' message of an ApplicationException. That exception is rethrown as it is, so callers'
        ' error results carry the portal's message.
        If Not response.IsSuccessStatusCode Then

            Try

                Dim msg As String = response.Content.ReadAsStringAsync.Result

                If Not String.IsNullOrWhiteSpace(msg) Then

                    Throw New ApplicationException(XElement.Parse(msg).Value)

                Else

                    Throw New Exception(CStr(response.StatusCode))

                End If

            Catch ex As ApplicationException

                Throw

            Catch ex As Exception

                ' A body that is not valid XML, or a blank body, ends in a plain exception whose
                ' message is the status code.
                Throw New Exception(CStr(response.StatusCode))

            End Try

        End If

        Dim result As String = response.Content.ReadAsStringAsync.Result

        If Not String.IsNullOrWhiteSpace(result) Then

            ' Removing every double quote turns a JSON string body, such as a quoted id, into the
            ' bare id text that callers pass to New Guid. Quotes inside the body are removed as
            ' well.
            Return result.Replace("""", "")

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Blocks on Result. Only Get (the default) and Delete are accepted.
    ''' </summary>
    Public Function CreateWebApiGetRequestSync(Of T)(path As String, domain As String, user As String, password As String, Optional method As Core.Definitions.HttpMethodEnum = Core.Definitions.HttpMethodEnum.GetMethod) As T

        'path: {controller}/{method}/{p1}/{p2}

        SetWebApiProperties(user, domain, password)

        Dim result As T = Nothing

        Dim response As HttpResponseMessage = Nothing

        ' PUT and POST are rejected here. Uploads with a body must go through
        ' CreateWebApiPostRequestAsync.
        Select Case method

            Case Core.Definitions.HttpMethodEnum.GetMethod

                response = _client.GetAsync(BASEADDRESSWEBAPI & path).Result

            Case Core.Definitions.HttpMethodEnum.DeleteMethod

                response = _client.DeleteAsync(BASEADDRESSWEBAPI & path).Result

            Case Else

                Throw New Exception("invalid http method. only get or delete is allowed.")

        End Select

        ' A non-success status throws with only the status code as message. Any error body from
        ' the portal is not read on this path.
        If Not response.IsSuccessStatusCode Then

            Throw New Exception(CStr(response.StatusCode))

        End If

        Dim c = response.Content.ReadAsStringAsync.Result

        ' An empty body yields Nothing for reference types and the default value otherwise. For a
        ' timestamp that default is DateTimeOffset.MinValue. Callers cannot tell this apart from a
        ' real answer. A body that fails to deserialise is logged and the exception is rethrown.
        If Not String.IsNullOrWhiteSpace(c) Then

            Try

                Return JsonService.Deserialize(Of T)(c)

            Catch ex As Exception

                _logger.Error("Exception", ex)
                Throw

            End Try

        End If

        Return result

    End Function

    ''' <summary>
    ''' When attached to a Json.NET serializer's Error event, marking the error context handled
    ''' makes the serializer skip the failing member and continue instead of throwing.
    ''' </summary>
    Public Sub HandleDeserializationError(sender As Object, e As Newtonsoft.Json.Serialization.ErrorEventArgs)

        e.ErrorContext.Handled = True

    End Sub

    ''' <summary>
    ''' Deletes the data list on the portal with an HTTP DELETE. Any failure is returned as an error
    ''' result.
    ''' </summary>
    Public Function DeleteDataList(account As Account, data As DataList) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        End If

        Try

            CreateWebApiGetRequestSync(Of String)("/v1/datalists/delete/" + data.Id.ToString(), account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.DeleteMethod)

        Catch ex As Exception


            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Deletes a user by UserId. This method does not check the account for null or blank
    ''' credentials, unlike most others.
    ''' </summary>
    Public Function DeleteUser(account As Account, user As User) As Result

        Try

            CreateWebApiGetRequestSync(Of String)("/v1/users/delete/" + user.UserId, account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.DeleteMethod)

        Catch ex As Exception


            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Posts the whole user object to an update path that also carries the UserId. The response
    ''' body is ignored.
    ''' </summary>
    Public Function UpdateUser(account As Account, user As User) As Result

        Try

            CreateWebApiPostRequestAsync("/v1/users/update/" + user.UserId, account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, user)

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Creates a user on the portal and stores the returned id on the caller's user object. A body
    ''' that is not a Guid makes New Guid throw, and that becomes an error result.
    ''' </summary>
    Public Function CreateUser(account As Account, ByRef user As User) As Result

        If account Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Domain) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf String.IsNullOrWhiteSpace(account.Password) Then

            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")

        ElseIf user Is Nothing Then

            Return ServiceHelper.CreateErrorResult("Kein User angegeben.")

        End If

        Try

            Dim new_id = CreateWebApiPostRequestAsync("/v1/users/add", account.Domain, "1000", account.Password, Core.Definitions.HttpMethodEnum.PostMethod, user)

            user.Id = New Guid(new_id)

        Catch ex As Exception

            Return ServiceHelper.CreateErrorResult(ex)

        End Try

        Return New Result

    End Function

    ''' <summary>
    ''' Formats a byte count with binary units from B up to PB. The number is rounded to one decimal
    ''' place and printed in the current culture's number format.
    ''' </summary>
    Public Shared Function ReadableSize(bytes As Long) As String

        If bytes = 0 Then

            Return "0 B"

        End If

        Dim sizes As String() = New String() {"B", "KB", "MB", "GB", "TB", "PB"}
        ' The unit index is the floor of the base-1024 logarithm. For 1536 the logarithm is about
        ' 1.058, so the order is 1 (KB). For 500 it is below 1, so the order is 0 (B).
        Dim order As Integer = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)))
        ' The count is divided by 1024 to the power of the order. For example, 1536 / 1024 = 1.5
        ' gives "1.5 KB", and 500 / 1 gives "500 B".
        Return Math.Round(bytes / Math.Pow(1024, order), 1).ToString() + " " + sizes(order)

    End Function

    ''' <summary>
    ''' Awaits the GET or DELETE request but reads the body synchronously. It first tries XML
    ''' deserialisation of the body into T, and returns the default of T when the body is blank or
    ''' when both parsing attempts fail.
    ''' </summary>
    Public Async Function CreateWebApiGetRequestAsync(Of T)(path As String, domain As String, user As String, password As String, method As Core.Definitions.HttpMethodEnum) As Task(Of T)

        'path: {controller}/{method}/{p1}/{p2}

        SetWebApiProperties(user, domain, password)

        Dim result As T = Nothing

        Dim response As HttpResponseMessage = Nothing

        Select Case method

            Case Core.Definitions.HttpMethodEnum.GetMethod

                response = Await _client.GetAsync(BASEADDRESSWEBAPI & path)

            Case Core.Definitions.HttpMethodEnum.DeleteMethod

                response = Await _client.DeleteAsync(BASEADDRESSWEBAPI & path)

            Case Else

                Throw New Exception("invalid http method. only get or delete is allowed.")

        End Select

        If Not response.IsSuccessStatusCode Then

            Throw New Exception(CStr(response.StatusCode))

        End If

        Dim c = response.Content.ReadAsStringAsync.Result

        If Not String.IsNullOrWhiteSpace(c) Then

            Try

                ' The first attempt treats the body as a serialised instance of T in XML.
                result = XmlService.XMLDeSerialize(Of T)(c)

            Catch ex As Exception

                Try

                    ' Fallback for a single XML element: its text is converted with the
                    ' TypeConverter registered for T. For example, with T as Guid, the element
                    ' text is parsed as a Guid. Any failure here is swallowed, leaving result at
                    ' its default.
                    Dim str = XElement.Parse(c).Value

                    Dim conv = System.ComponentModel.TypeDescriptor.GetConverter(GetType(T))
                    result = DirectCast(conv.ConvertFrom(str), T)

                Catch ex2 As Exception

                End Try

            End Try


        End If

        Return result

    End Function

End Class
