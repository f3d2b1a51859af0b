' Turns a change to a condition's Source, Value or Operator property into a shallow ControlChanged
' notification.
Imports System.ComponentModel

Partial Public Class VisibilityCondition
    Private Sub Condition_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        If e.PropertyName = "Source" OrElse e.PropertyName = "Value" OrElse e.PropertyName = "Operator" Then
            RaiseEvent ControlChanged(False)
        End If
    End Sub
End Class
