''' <summary>
''' Layout of the designer's preview pane (Settings.PreviewLayout, Account.PreviewLayout).
''' </summary>
Public Enum PreviewLayoutEnum
    [Default]
End Enum
