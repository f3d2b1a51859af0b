Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services

''' <summary>
''' Checks how AppService saves whole apps and single controls as JSON and loads them back, and how
''' it keeps input field names unique. It also checks CustomDataService's parsing of a control's
''' custom data. NewGroup and NewApp build an app with one page that holds the given groups. The
''' tests then add pages or controls and pass the app through ToJson and LoadAppFromJson or through
''' the static name helpers.
''' </summary>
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
        ' The page is titled after the first group, so at least one group must be passed.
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
        ' Duplicated as the page lists do: Profi puts the copy on a page of its own.
        Dim copy = choice.Clone()
        ' The copy still carries the taken name "wahl", so it is renamed to "wahl_1" before it is
        ' placed in the app.
        AppService.SetUniqueInputFieldName(app, copy)
        If appDesign = Design.Profi Then
            app.Pages.Add(New PageDesigner() With {.Id = Guid.NewGuid()})
            app.Pages.Last().Content.Add(NewGroup(copy.InputFieldName, copy))
        Else
            app.Pages.First().Content.Last().FormControls.Add(copy)
        End If
        Dim service As New AppService()

        Dim json = service.ToJson(app)
        Dim back = service.LoadAppFromJson(json)

        ' Saved, each group of a Grouped app is a page of its own; loaded, they are one page again.
        Assert.Equal(If(appDesign = Design.Standard, 1, If(appDesign = Design.Grouped, 2, 5)),
                     service.JsonService.Deserialize(Of DalnoFen.Interfaces.BriteNex.ICApp)(json).Pages.Count)
        Assert.Equal("Prüfung", back.Name)
        If appDesign <> Design.Profi Then
            ' For Standard and Grouped the app loads back as a single page that holds both groups
            ' in their original order.
            Assert.Equal({"Person", "Auswahl"}, Assert.Single(back.Pages).Content.Select(Function(c) c.Title))
        End If
        Dim controls = back.Pages.SelectMany(Function(p) p.Content).SelectMany(Function(c) c.FormControls).Cast(Of FormControlDesigner)().ToList()
        ' Controls come back in page, group and control order, with the copy last.
        Assert.Equal({"name", "summe", "hinweis", "wahl", "wahl_1"}, controls.Select(Function(c) c.InputFieldName))
        Assert.Equal(FormControlType.Textbox, controls(0).Type)
        Assert.Equal("Max", controls(0).Content)
        Assert.Equal("[a]+1", controls(1).Content)
        Assert.Equal("Hallo", Assert.Single(controls(2).Values).Content)
        ' The original checkbox and its copy must both keep the default value and the condition on
        ' "name".
        For Each c In controls.Skip(3)
            Assert.Equal("ja", Assert.Single(c.Values).Content)
            Dim backCondition = Assert.IsType(Of Condition)(Assert.Single(c.VisibilityCondition.Conditions))
            Assert.Equal("name", backCondition.Source)
            Assert.Equal(OperatorTypeEnum.EQUALS, backCondition.[Operator])
            Assert.Equal("x", backCondition.Value)
        Next
        ' A freshly loaded app starts with no unsaved changes.
        Assert.False(back.HasUnsavedChanges)
        ' An own app serves as template for a new one.
        Assert.Equal("Prüfung", service.CloneIxtaTo(back).Name)
    End Sub

    <Fact>
    Public Sub CopiedGroupCarriesTheContentOfItsControls()
        Dim group = NewGroup("Eins", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name", .Content = "Max"})

        ' A group serialized with FormControlToJson and read back as the base FormControlDesigner
        ' must keep its child. The text box's Content "Max" comes back as that child's single
        ' value.
        Dim copy = New JsonService().Deserialize(Of FormControlDesigner)(New AppService().FormControlToJson(group))

        Assert.Equal("Max", Assert.Single(Assert.Single(copy.FormControls).Values).Content)
    End Sub

    <Fact>
    Public Sub ValidateAppRejectsDuplicateFieldNames()
        Dim app = NewApp(Design.Profi, NewGroup("Eins", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name"}),
                         NewGroup("Zwei", New TextBoxFormControl() With {.Id = Guid.NewGuid(), .InputFieldName = "name"}))

        ' Both groups sit on the same page with the same field name, so ValidateApp throws an
        ' ApplicationException whose message names the field.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() AppService.ValidateApp(app))
        Assert.Contains("name", ex.Message)
    End Sub

    <Fact>
    Public Sub ValidateAppNamesUnnamedControlsAfterTheirLabelAndNumbersATakenOne()
        Dim unnamed As New TextBoxFormControl() With {.Id = Guid.NewGuid(), .Label = "Ihr Name"}
        ' The unnamed control takes its name from the label, with the space becoming an underscore
        ' ("Ihr_Name"). That name is already taken, so "_1" is appended.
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

        ' "name_7" is not in use yet, so it counts as unique, while "name" clashes.
        Assert.True(AppService.IsUniqueFieldName(app, element))
        element.InputFieldName = "name"
        Assert.False(AppService.IsUniqueFieldName(app, element))
        AppService.SetUniqueInputFieldName(app, element)
        AppService.SetUniqueInputFieldName(app, unnamed)

        ' "name" and "name_1" are taken, so the first free suffix is 2. The label "Straße Nr."
        ' turns its space into an underscore and drops the dot.
        Assert.Equal("name_2", element.InputFieldName)
        Assert.Equal("Straße_Nr", unnamed.InputFieldName)
        ' Neither element was added to the app, so validation sees only the original "name" and
        ' "name_1" and passes.
        AppService.ValidateApp(app)
    End Sub

    <Fact>
    Public Sub CustomDataIsReadIntoADictionaryAndBrokenDataGivesAnEmptyOne()
        ' The JSON keys match CustomDataEnum member names, which is how the dictionary is indexed
        ' by enum.
        Dim element As New TextBoxFormControl() With {.CustomData = "{""DefaultDateToday"":""true"",""FileName"":""a.pdf""}"}

        Dim data = CustomDataService.GetCustomDataDictionary(element)

        Assert.Equal("true", data(CustomDataEnum.DefaultDateToday))
        Assert.Equal("a.pdf", data(CustomDataEnum.FileName))
        element.CustomData = "kein json"
        ' Text that is not JSON, and a null element, each give an empty dictionary rather than an
        ' exception.
        Assert.Empty(CustomDataService.GetCustomDataDictionary(element))
        Assert.Empty(CustomDataService.GetCustomDataDictionary(Nothing))
    End Sub

End Class
