Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.UI

''' <summary>
''' Each case passes a whole string and one TextboxMode to KeyInputHelper.IsAllowed and asserts
''' whether that text is accepted.
''' </summary>
Public Class KeyInputHelperTests

    <Fact>
    Public Sub ConditionValueInputTakesDigitsOnly()
        ' VisibilityConditionWindow filters typed condition values through IsNumeric.
        Assert.True(KeyInputHelper.IsAllowed("2024", TextboxMode.IsNumeric))
        Assert.False(KeyInputHelper.IsAllowed("2a", TextboxMode.IsNumeric))
        ' IsNumeric refuses an empty value, unlike the phone mode tested below, which accepts one.
        Assert.False(KeyInputHelper.IsAllowed("", TextboxMode.IsNumeric))
        ' IsNumber is a separate mode from IsNumeric, and it must reject a letter as well.
        Assert.False(KeyInputHelper.IsAllowed("2a", TextboxMode.IsNumber))
    End Sub

    <Fact>
    Public Sub DecimalInputTakesPointAndMinusButNoComma()
        Assert.True(KeyInputHelper.IsAllowed("-1.5", TextboxMode.IsDouble))
        ' A comma as the decimal separator is refused for both IsDouble and IsCurrency, so only
        ' the point is accepted.
        Assert.False(KeyInputHelper.IsAllowed("1,5", TextboxMode.IsDouble))
        Assert.False(KeyInputHelper.IsAllowed("1,5", TextboxMode.IsCurrency))
    End Sub

    <Fact>
    Public Sub PhoneInputMayBeEmptyButTakesNoLetters()
        Assert.True(KeyInputHelper.IsAllowed("", TextboxMode.IsPhoneNumber))
        ' Digits mixed with a plus sign, parentheses, hyphens and a hash all pass.
        Assert.True(KeyInputHelper.IsAllowed("+49(30)123-45#6", TextboxMode.IsPhoneNumber))
        Assert.False(KeyInputHelper.IsAllowed("0301x", TextboxMode.IsPhoneNumber))
    End Sub

    <Fact>
    Public Sub OtherModesTakeAnyText()
        ' Letters, commas, spaces and an exclamation mark all pass in IsSingleLine mode.
        Assert.True(KeyInputHelper.IsAllowed("frei, Text!", TextboxMode.IsSingleLine))
    End Sub

End Class
