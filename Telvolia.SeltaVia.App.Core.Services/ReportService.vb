' Loads the reports of workflow app designers and keeps each app's default report in line with its
' DefaultReportEnabled flag, using the report endpoints through a TelvoliaService created on first
' use. LoadReports reads everything through GetAllReports, which marks a report as default only
' when its name is "Default (.PDF)". HandleDefaultReport creates the missing report under that
' same name, so the name is the link between the two. SaveReport adds or updates a report and sets
' its timestamps from the local clock. Read failures come back as error Results, and LoadReports
' leaves the apps unchanged when that happens.
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports DalnoFen.Interfaces.Portal
Imports DalnoFen.Types
Imports System.Collections.ObjectModel

Public Class ReportService
    Private ReadOnly Property JsonService As JsonService
        Get
            Return _json_service.Value
        End Get
    End Property

    Private _json_service As New Lazy(Of JsonService)

    Private ReadOnly Property TelvoliaService As TelvoliaService
        Get
            Return _cc_service.Value
        End Get
    End Property

    Private _cc_service As New Lazy(Of TelvoliaService)

    ''' <summary>
    ''' Loads reports for each app
    ''' and takes over the enabled state of the default report.
    ''' </summary>
    Public Sub LoadReports(account As Account, britenex As List(Of WorkflowAppDesigner))

        ' An empty list returns before the account check, so a null account only throws when there
        ' are apps to fill.
        If britenex.Any Then
            If account Is Nothing Then
                Throw New NullReferenceException("account must not be empty")
            End If

            Dim result = GetAllReports(account)
            ' If the read fails or finds no reports, each app keeps the reports it already had.
            If result.Success AndAlso result.Reports.Any() Then
                For Each ixtato In britenex
                    ' Replaces the app's collection with only the reports whose AppId matches the
                    ' app's Id.
                    ixtato.Reports = New ObservableCollection(Of Report)(result.Reports.Where(Function(f) f.AppId = ixtato.Id))
                    Dim default_report = ixtato.Reports.FirstOrDefault(Function(f) f.IsDefault)
                    If default_report IsNot Nothing Then
                        ' Saving and restoring HasUnsavedChanges around the DefaultReportEnabled
                        ' assignment keeps the load from leaving the app marked as edited,
                        ' whatever that setter does.
                        Dim unsaved_changes = ixtato.HasUnsavedChanges
                        ixtato.DefaultReportEnabled = default_report.Enabled
                        ixtato.HasUnsavedChanges = unsaved_changes
                    End If
                Next
            End If
        End If
    End Sub

    Private Function SaveReport(account As Account, report As Report) As Result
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
        ' Serialized before the branch, so the body holds the Id as it was at call time, which is
        ' empty for an add.
        Dim json = ToJson(report)

        If report.Id IsNot Nothing AndAlso report.Id <> Guid.Empty Then
            _cc_service.Value.CreateWebApiPostRequestAsync("/v1/britenex/reports/update", account.Domain, "1000", account.Password, HttpMethodEnum.PostMethod, json)
            ' ModifiedAt comes from the local clock, not from the server.
            report.ModifiedAt = DateTime.Now
        Else
            Dim report_id As String = _cc_service.Value.CreateWebApiPostRequestAsync("/v1/britenex/reports/add", account.Domain, "1000", account.Password, HttpMethodEnum.PostMethod, json)
            ' New Guid throws if the returned text is not a GUID. Like the post calls, this is
            ' outside any Try, so the exception reaches the caller.
            report.Id = New Guid(report_id)
            report.CreatedAt = DateTime.Now
            report.ModifiedAt = report.CreatedAt
        End If
        Return result
    End Function

    ''' <summary>
    ''' ensures that the ixtato has a default report
    ''' </summary>
    Public Sub HandleDefaultReport(account As Account, app As WorkflowAppDesigner, is_new As Boolean)
        ' Returns silently instead of reporting an error. app.Reports must already exist for the
        ' lookup below.
        If account Is Nothing Then Return
        If app Is Nothing Then Return

        Dim default_report = app.Reports.FirstOrDefault(Function(f) f.IsDefault)
        If default_report IsNot Nothing Then
            ' A request is sent only on a mismatch. For example, a report with Enabled True and an
            ' app with False becomes False and is updated; equal values send nothing.
            If default_report.Enabled <> app.DefaultReportEnabled Then
                default_report.Enabled = app.DefaultReportEnabled
                SaveReport(account, default_report)
            End If
        Else
            ' The name must stay "Default (.PDF)" so that GetAllReports recognises this report as
            ' the default on the next load.
            default_report = New Report() With {
                .AppId = app.Id,
                .IsDefault = True,
                .Enabled = app.DefaultReportEnabled,
                .Name = "Default (.PDF)",
                .ActionFormat = ResultFormat.PDF,
                .ActionType = ReportActionTypeEnum.SendEMail}
            ' Saved before it is added, so the report in the app's list already carries the
            ' server-assigned Id. The returned Result is ignored.
            SaveReport(account, default_report)
            app.Reports.Add(default_report)
        End If
    End Sub

    ''' <summary>
    ''' gets all reports of the account
    ''' </summary>
    Private Function GetAllReports(account As Account) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If
        Dim result As New Result()
        Try
            Dim list As ReportList = _cc_service.Value.CreateWebApiGetRequestSync(Of ReportList)(
                        "/v1/britenex/reports/getall",
                        account.Domain, account.User, account.Password)
            ' A null list gives a result with no reports, not an error.
            If list Is Nothing Then
                Return result
            End If

            For Each rep As Report In list
                ' IsDefault is not read from the server; it is derived from the name alone.
                rep.IsDefault = (rep.Name = "Default (.PDF)")
                result.Reports.Add(rep)
            Next
        Catch ex As Exception
            Return ServiceHelper.CreateErrorResult(ex.Message)
        End Try
        Return result
    End Function

    Private Function GetReportsByAppId(account As Account, app_id As String) As Result
        If account Is Nothing Then
            Return ServiceHelper.CreateErrorResult("Sie sind nicht angemeldet.")
        End If

        If String.IsNullOrWhiteSpace(app_id) Then

            Return ServiceHelper.CreateErrorResult("Keine IxtaTo.Id angegeben!")

        End If
        Dim result As New Result()
        Try

            ' Unlike GetAllReports, this does not set IsDefault on the returned reports.
            Dim list As ReportList = _cc_service.Value.CreateWebApiGetRequestSync(Of ReportList)(
                "/v1/britenex/reports/getall/" & app_id,
               account.Domain, account.User, account.Password)

            If list Is Nothing Then
                Return result
            End If

            For Each rep In list
                result.Reports.Add(rep)
            Next
        Catch ex As Exception
            Return ServiceHelper.CreateErrorResult(ex.Message)
        End Try

        Return result
    End Function

    Public Function FromXml(xml As String) As Report
        ' A blank string is rejected before any attempt to deserialize it.
        If String.IsNullOrWhiteSpace(xml) Then
            Throw New NullReferenceException("no report xml")
        End If
        Try
            Return XmlService.XMLDeSerialize(Of Report)(xml)
        Catch ex As Exception
            ' The bare Throw rethrows the same exception and keeps its stack trace.
            Throw
        End Try
    End Function
    Public Function ToJson(obj As Report) As String
        Return JsonService.Serialize(Of Report)(obj)
    End Function
End Class
