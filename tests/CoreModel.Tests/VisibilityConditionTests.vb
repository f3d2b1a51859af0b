Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Checks which edits of a Condition raise ControlChanged on its VisibilityCondition, both for
''' conditions added to the existing list and for a list assigned as a whole.
''' </summary>
Public Class VisibilityConditionTests

    <Fact>
    Public Sub OnlySourceValueAndOperatorOfAConditionCountAsAControlChange()
        Dim visibility As New VisibilityCondition
        Dim condition As New Condition
        visibility.Conditions.Add(condition)
        Dim changes = 0
        AddHandler visibility.ControlChanged, Sub(deep) changes += 1

        condition.CaseSensitive = True
        condition.IsEnabled = False
        ' Changing CaseSensitive or IsEnabled raises no event.
        Assert.Equal(0, changes)

        condition.Value = "Ja"
        condition.Source = "Zustimmung"
        condition.Operator = DalnoFen.Types.OperatorTypeEnum.NOTEQUALS

        ' Value, Source and Operator each raise one event, giving three.
        Assert.Equal(3, changes)
    End Sub

    <Fact>
    Public Sub ConditionsOfAnAssignedListCountAsControlChanges()
        Dim visibility As New VisibilityCondition
        Dim condition As New Condition
        ' The assigned collection already holds the condition, so the setter must also hook up the
        ' items it contains; without that, the Value change below would count zero.
        visibility.Conditions = New ObjectModel.ObservableCollection(Of DalnoFen.Interfaces.BriteNex.ICondition) From {condition}
        Dim changes = 0
        AddHandler visibility.ControlChanged, Sub(deep) changes += 1

        condition.Value = "Ja"

        Assert.Equal(1, changes)
    End Sub
End Class
