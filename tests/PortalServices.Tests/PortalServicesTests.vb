Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services

''' <summary>
''' Joining the Portal collection gives these tests one shared PortalStandInFixture, and xUnit does
''' not run tests in the same collection in parallel.
''' </summary>
<Collection("Portal")>
Public Class PortalServicesTests

    Private Shared Function LoggedIn() As Account
        Dim account As New Account() With {.DomainLogin = "1000@" & PortalStandInFixture.Domain, .PasswordLogin = PortalStandInFixture.Password}
        Assert.True(New TelvoliaService().Login(account, False).Success)
        Return account
    End Function

    <Fact>
    Public Sub LoginTakesTheTypedCredentials()
        Dim account = LoggedIn()

        ' A successful login copies the typed DomainLogin and PasswordLogin values into Domain and
        ' Password.
        Assert.Equal("1000@" & PortalStandInFixture.Domain, account.Domain)
        Assert.Equal(PortalStandInFixture.Password, account.Password)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim account As New Account() With {.DomainLogin = "1000@" & PortalStandInFixture.Domain, .PasswordLogin = "wrong"}

        Dim result = New TelvoliaService().Login(account, False)

        Assert.False(result.Success)
        ' The refusal comes back as this German message in ErrorString rather than as an
        ' exception.
        Assert.Equal("Fehler beim Anmelden. Bitte prüfen Sie Ihre Zugangsdaten.", result.ErrorString)
        ' After a failed login, Domain stays unset.
        Assert.Null(account.Domain)
    End Sub

    <Fact>
    Public Sub SavedAppIsListedAndPublished()
        Dim account = LoggedIn()
        Dim service As New TelvoliaService()
        Dim app As New WorkflowAppDesigner() With {.Name = "Inspektion"}
        ' With its icon and logo set, saving needs no WPF image decoding.
        app.Resources.Add(New ResourceJson() With {.Key = "Resource.Icon", .Value = {1}})
        app.Resources.Add(New ResourceJson() With {.Key = "Resource.Logo", .Value = {2}})
        Dim user As New User() With {.UserId = "1001", .Name = "Muster"}

        Assert.True(service.SaveApp(account, app, True).Success)
        Assert.True(service.CreateUser(account, user).Success)
        Assert.True(service.PublishApp(account, app, user.Id.ToString()).Success)

        Assert.Equal("Inspektion", service.GetApps(account).Apps.Single(Function(a) a.Id = app.Id).Name)
        ' After publishing to this one user, that user is the only one listed for the app.
        Assert.Equal("1001", Assert.Single(service.GetUsersByAppId(account, app.Id.Value).Users).UserId)
    End Sub

    <Fact>
    Public Sub SavedDataListIsReadBack()
        Dim account = LoggedIn()
        Dim service As New TelvoliaService()
        Dim list As New DataList() With {.Name = "Orte"}
        list.Items.Add(New ValueJson() With {.Text = "Berlin"})
        list.Items.Add(New ValueJson() With {.Text = "Köln"})

        Assert.True(service.SaveDataList(account, list, True).Success)
        ' list.Id.Value depends on SaveDataList having set the Id. The lookup by that Id must
        ' return exactly one list.
        Dim back = Assert.Single(service.GetDataListById(account, list.Id.Value).DataLists)

        Assert.Equal("Orte", back.Name)
        ' The items come back in the order they were added.
        Assert.Equal({"Berlin", "Köln"}, back.Items.Select(Function(i) i.Text))
    End Sub

    <Fact>
    Public Sub NewColorSchemeIsSavedWithThePortalsId()
        Dim account = LoggedIn()
        Dim service As New TelvoliaService()
        Dim scheme As New ColorSchemeCustom() With {.Title = "Hausfarben"}

        ' The scheme has no Id before the save. The Single lookup below matches on the Id that the
        ' save stores.
        Assert.True(service.SaveColorScheme(account, scheme, True).Success)

        Assert.Equal("Hausfarben", service.GetColorSchemes(account).ColorSchemes.Single(Function(c) c.Id = scheme.Id).Title)
    End Sub

    <Fact>
    Public Sub SavedMappingLoadsBack()
        Dim account = LoggedIn()
        Dim service As New MappingService()
        Dim mapping As New DalnoFen.Models.Pris.Mapping() With {.Name = "Aufträge", .AppId = Guid.NewGuid(), .MappingType = MappingTypes.Result, .CreatedAt = DateTimeOffset.Now.AddHours(-1)}

        Assert.True(service.SaveMapping(account, mapping).Success)

        Assert.Equal("Aufträge", service.GetMappings(account).Mappings.Single(Function(m) m.Id = mapping.Id).Name)
        ' Saved just now, so the server holds no newer change.
        Assert.False(service.HasMappingRaceCondition(account, mapping).MappingChanged)
    End Sub

    <Fact>
    Public Sub DefaultReportIsSavedAndLoadedForTheApp()
        Dim account = LoggedIn()
        Dim service As New ReportService()
        Dim app As New WorkflowAppDesigner() With {.Id = Guid.NewGuid(), .DefaultReportEnabled = True}

        ' With DefaultReportEnabled set to True, this call saves a default report for the app.
        service.HandleDefaultReport(account, app, True)
        Dim loaded As New WorkflowAppDesigner() With {.Id = app.Id, .DefaultReportEnabled = False}
        service.LoadReports(account, New List(Of WorkflowAppDesigner) From {loaded})

        Assert.True(Assert.Single(loaded.Reports).IsDefault)
        Assert.True(loaded.DefaultReportEnabled)
    End Sub

End Class
