Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Checks the designer app's change tracking and its validation flags. Edits to a nested control
''' mark the app as changed until ResetUnsavedChanges. Duplicate field names and conditions that
''' name an unknown field are flagged on the controls and clear as soon as names change. CanSave and
''' CanPublish follow the pending changes, the design and the Id. AppWith builds the tree of one
''' page and one group that the flags are evaluated over.
''' </summary>
Public Class WorkflowAppDesignerTests

    ''' <summary>
    ''' An app with one page whose group holds the given controls.
    ''' </summary>
    Private Shared Function AppWith(ParamArray controls As FormControlDesigner()) As WorkflowAppDesigner
        Dim app As New WorkflowAppDesigner With {.Name = "App"}
        Dim page As New PageDesigner
        app.Pages.Add(page)
        Dim group As New GroupFormControl
        page.Content.Add(group)
        For Each c In controls
            group.FormControls.Add(c)
        Next
        Return app
    End Function

    <Fact>
    Public Sub EditOfAControlOnAPageIsAnUnsavedChangeUntilReset()
        Dim field As New TextBoxFormControl With {.InputFieldName = "Name"}
        Dim app = AppWith(field)
        ' The app is reset first so that only the label edit below counts as a change.
        app.ResetUnsavedChanges()
        Assert.False(app.HasUnsavedChanges)

        field.Label = "Ihr Name"

        Assert.True(app.HasUnsavedChanges)
        app.ResetUnsavedChanges()
        Assert.False(app.HasUnsavedChanges)
    End Sub

    <Fact>
    Public Sub FieldNamesThatDifferOnlyInCaseOrSpacesAreDuplicates()
        Dim first As New TextBoxFormControl With {.InputFieldName = "Name"}
        ' "name " differs from "Name" only in case and a trailing space, yet both controls are
        ' flagged.
        Dim second As New TextBoxFormControl With {.InputFieldName = "name "}
        AppWith(first, second)
        Assert.True(first.HasDuplicateInputFieldName)
        Assert.True(second.HasDuplicateInputFieldName)

        second.InputFieldName = "Ort"

        Assert.False(first.HasDuplicateInputFieldName)
        Assert.False(second.HasDuplicateInputFieldName)
        second.InputFieldName = "name"
        ' After a detour through a clashing name, an empty name is not reported as a duplicate.
        second.InputFieldName = ""
        Assert.False(second.HasDuplicateInputFieldName)
    End Sub

    <Fact>
    Public Sub VisibilityConditionOnAnUnknownFieldIsInvalidUntilItNamesOne()
        Dim source As New CheckboxFormControl With {.InputFieldName = "Zustimmung"}
        Dim condition As New Condition With {.Source = "Fehlt"}
        Dim shown As New TextBoxFormControl With {.InputFieldName = "Grund", .VisibilityCondition = New VisibilityCondition}
        shown.VisibilityCondition.Conditions.Add(condition)
        AppWith(source, shown)
        Assert.True(shown.HasInvalidVisibilityCondition)

        ' Pointing the condition at an existing field clears the flag with no further call.
        condition.Source = "Zustimmung"

        Assert.False(shown.HasInvalidVisibilityCondition)
    End Sub

    <Fact>
    Public Sub CanSaveNeedsChangesAndPagesOutsideTheStandardDesign()
        Dim app As New WorkflowAppDesigner With {.Name = "App"}
        ' Under Profi the new app cannot be saved. Switching to Standard makes it savable, and a
        ' reset then blocks saving again, so CanSave depends on both the design and pending
        ' changes.
        app.Layout.PredefinedDesign = Design.Profi
        Assert.False(app.CanSave)
        app.Layout.PredefinedDesign = Design.Standard
        Assert.True(app.CanSave)

        app.ResetUnsavedChanges()

        Assert.False(app.CanSave)
    End Sub

    <Fact>
    Public Sub CanPublishNeedsASavedId()
        Dim app As New WorkflowAppDesigner With {.Name = "App"}
        Assert.False(app.CanPublish)
        ' An empty Guid counts the same as no Id.
        app.Id = Guid.Empty
        Assert.False(app.CanPublish)

        app.Id = Guid.NewGuid()

        Assert.True(app.CanPublish)
    End Sub
End Class
