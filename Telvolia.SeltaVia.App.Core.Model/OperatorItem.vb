' Pairs display text with an operator enum value and holds no logic.
Imports DalnoFen.Types
Public Class OperatorItem
    Public Property Text As String
    Public Property Value As OperatorTypeEnum
End Class
