Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services

Public Class AppServiceTests

    Private Shared Function NewGroup(title As String, ParamArray controls As FormControlDesigner()) As GroupFormControl
        Dim group As New GroupFormControl() With {.Id = Guid.NewGuid(), .Title = title}
        For Each c In controls
            group.FormControls.Add(c)
        Next
        Return group
    End Function

    Private Shared Function NewApp(design As Design, ParamArray groups As GroupFormControl()) As WorkflowAppDesigner
        Dim app As New WorkflowAppDesigner() With {.Name = "Prüfung"}
        app.Layout.PredefinedDesign = design
        Dim page As New PageDesigner() With {.Id = Guid.NewGuid(), .Title = groups(0).Title}
        For Each g In groups
            page.Content.Add(g)
        Next
        app.Pages.Add(page)
        Return app
    End Function

    <Theory>
    <InlineData(Design.Standard)>
    <InlineData(Design.Grouped)>
    <InlineData(Design.Profi)>
    Public Sub AppSavedAsJsonLoadsBackWithPagesControlsAndConditions(appDesign As Design)
        Dim name As New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name", .Content = "Max"}
        Dim sum As New FormulaFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "summe", .Content = "[a]+1"}
        Dim hint As New TextFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "hinweis"}
        hint.Values.Add(New ValueJson() With {.Content = "Hallo"})
        Dim choice As New CheckboxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "wahl"}
        choice.Values.Add(New ValueJson() With {.Content = "ja", .IsDefault = True})
        Dim condition As New VisibilityCondition()
        condition.Conditions.Add(New Condition() With {.Source = "name", .[Operator] = OperatorTypeEnum.EQUALS, .Value = "x"})
        choice.VisibilityCondition = condition
        Dim app As WorkflowAppDesigner
        If appDesign = Design.Profi Then
            ' Profi holds one control per page, each in a group of its own.
            app = NewApp(appDesign, NewGroup("Name", name))
            For Each c In {sum, hint, choice}
                Dim page As New PageDesigner() With {.Id = Guid.NewGuid()}
                page.Content.Add(NewGroup(c.InputFieldName, c))
                app.Pages.Add(page)
            Next
        Else
            app = NewApp(appDesign, NewGroup("Person", name, sum), NewGroup("Auswahl", hint, choice))
        End If
        Dim service As New AppService()

        Dim json = service.ToJson(app)
        Dim back = service.LoadAppFromJson(json)

        ' Saved, each group of a Grouped app is a page of its own; loaded, they are one page again.
        Assert.Equal(If(appDesign = Design.Standard, 1, If(appDesign = Design.Grouped, 2, 4)),
                     service.JsonService.Deserialize(Of DalnoFen.Interfaces.BriteNex.ICApp)(json).Pages.Count)
        Assert.Equal("Prüfung", back.Name)
        If appDesign <> Design.Profi Then
            Assert.Equal({"Person", "Auswahl"}, Assert.Single(back.Pages).Content.Select(Function(c) c.Title))
        End If
        Dim controls = back.Pages.SelectMany(Function(p) p.Content).SelectMany(Function(c) c.FormControls).Cast(Of FormControlDesigner)().ToList()
        Assert.Equal({"name", "summe", "hinweis", "wahl"}, controls.Select(Function(c) c.InputFieldName))
        Assert.Equal(FormControlType.Textbox, controls(0).Type)
        Assert.Equal("Max", controls(0).Content)
        Assert.Equal("[a]+1", controls(1).Content)
        Assert.Equal("Hallo", Assert.Single(controls(2).Values).Content)
        Assert.Equal("ja", Assert.Single(controls(3).Values).Content)
        Dim backCondition = Assert.Single(controls(3).VisibilityCondition.Conditions)
        Assert.Equal("name", backCondition.Source)
        Assert.Equal(OperatorTypeEnum.EQUALS, backCondition.[Operator])
        Assert.Equal("x", backCondition.Value)
        Assert.False(back.HasUnsavedChanges)
    End Sub

    <Theory>
    <InlineData(Design.Standard)>
    <InlineData(Design.Profi)>
    Public Sub NewAppWithADuplicatedControlUnderARuleSavesToAFileAndOpensAgain(design As Design)
        ' Made as NewAppControl makes it (without its default images, which need WPF): one page
        ' holding one group.
        Dim app As New WorkflowAppDesigner() With {.Name = "Neu"}
        app.Layout.PredefinedDesign = design
        app.Pages.Add(New PageDesigner())
        app.Pages.First().Content.Add(New GroupFormControl With {.Id = Guid.NewGuid(), .Title = "Person"})
        Dim mail As New TextBoxFormControl With {.Id = Guid.NewGuid(), .InputFieldName = "mail", .Content = "a@b.de", .VisibilityCondition = New VisibilityCondition}
        mail.VisibilityCondition.Conditions.Add(New Condition() With {.Source = "name", .[Operator] = OperatorTypeEnum.EQUALS, .Value = "x"})
        Dim group = app.Pages.First().Content.First()
        group.FormControls.Add(mail)
        Dim duplicate = mail.Clone()
        AppService.SetUniqueInputFieldName(app, duplicate)
        group.FormControls.Add(duplicate)
        Dim service As New AppService()
        Dim saved = Path.GetTempFileName()

        File.WriteAllText(saved, service.ToJson(app))
        Dim back = service.LoadAppFromJson(File.ReadAllText(saved))
        File.Delete(saved)

        Dim backGroup = back.Pages.Single().Content.Single()
        Assert.Equal("Person", backGroup.Title)
        Assert.All(backGroup.FormControls, Sub(c)
                                               Assert.Equal("a@b.de", Assert.IsType(Of TextBoxFormControl)(c).Content)
                                               Assert.Equal("name", Assert.IsType(Of Condition)(c.VisibilityCondition.Conditions.Single()).Source)
                                           End Sub)
        Assert.Equal({"mail", "mail_1"}, backGroup.FormControls.Select(Function(c) c.InputFieldName))
        Assert.Equal("Neu", service.CloneIxtaTo(back).Name)
    End Sub

    <Fact>
    Public Sub ValidateAppRejectsDuplicateFieldNames()
        Dim app = NewApp(Design.Profi, NewGroup("Eins", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name"}),
                         NewGroup("Zwei", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name"}))

        Dim ex = Assert.Throws(Of ApplicationException)(Sub() AppService.ValidateApp(app))
        Assert.Contains("name", ex.Message)
    End Sub

    <Fact>
    Public Sub ValidateAppNamesUnnamedControlsAfterTheirLabelAndNumbersATakenOne()
        Dim unnamed As New TextBoxFormControl() With {.Id = Guid.NewGuid(), .Label = "Ihr Name"}
        Dim app = NewApp(Design.Profi, NewGroup("Eins", unnamed, New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "Ihr_Name"}))

        AppService.ValidateApp(app)

        Assert.Equal("Ihr_Name_1", unnamed.InputFieldName)
    End Sub

    <Fact>
    Public Sub SetUniqueInputFieldNameNumbersATakenName()
        Dim app = NewApp(Design.Profi, NewGroup("Eins", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name"},
                                                New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name_1"}))
        Dim element As FormControlDesigner = New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name_7"}
        Dim unnamed As FormControlDesigner = New TextBoxFormControl() With {.Id = Guid.NewGuid(), .Label = "Straße Nr."}

        Assert.True(AppService.IsUniqueFieldName(app, element))
        element.InputFieldName = "name"
        Assert.False(AppService.IsUniqueFieldName(app, element))
        AppService.SetUniqueInputFieldName(app, element)
        AppService.SetUniqueInputFieldName(app, unnamed)

        Assert.Equal("name_2", element.InputFieldName)
        Assert.Equal("Straße_Nr", unnamed.InputFieldName)
        AppService.ValidateApp(app)
    End Sub

    <Fact>
    Public Sub CustomDataIsReadIntoADictionaryAndBrokenDataGivesAnEmptyOne()
        Dim element As New TextBoxFormControl() With {.CustomData = "{""DefaultDateToday"":""true"",""FileName"":""a.pdf""}"}

        Dim data = CustomDataService.GetCustomDataDictionary(element)

        Assert.Equal("true", data(CustomDataEnum.DefaultDateToday))
        Assert.Equal("a.pdf", data(CustomDataEnum.FileName))
        element.CustomData = "kein json"
        Assert.Empty(CustomDataService.GetCustomDataDictionary(element))
        Assert.Empty(CustomDataService.GetCustomDataDictionary(Nothing))
    End Sub

End Class
