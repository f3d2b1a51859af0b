Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Checks that Clone of a repeat control gives a new Id but copies its visibility condition and
''' child controls as the designer's own classes (VisibilityCondition, Condition,
''' TextBoxFormControl), with their values.
''' </summary>
Public Class FormControlDesignerTests

    <Fact>
    Public Sub CloneKeepsPresetValuesAndConditionsAsTheDesignersTypes()
        Dim repeat As New RepeatFormControl With {.Id = Guid.NewGuid(), .VisibilityCondition = New VisibilityCondition}
        repeat.VisibilityCondition.Conditions.Add(New Condition With {.Source = "Zustimmung"})
        repeat.FormControls.Add(New TextBoxFormControl With {.Id = Guid.NewGuid(), .InputFieldName = "Name", .Content = "Max"})

        Dim copy = repeat.Clone()

        Assert.IsType(Of RepeatFormControl)(copy)
        ' The original has a random Id, so a copied Id would make these equal and fail the test.
        Assert.NotEqual(repeat.Id, copy.Id)
        Assert.Equal("Zustimmung", Assert.IsType(Of Condition)(Assert.IsType(Of VisibilityCondition)(copy.VisibilityCondition).Conditions.Single()).Source)
        Assert.Equal("Max", Assert.IsType(Of TextBoxFormControl)(copy.FormControls.Single()).Content)
    End Sub
End Class
