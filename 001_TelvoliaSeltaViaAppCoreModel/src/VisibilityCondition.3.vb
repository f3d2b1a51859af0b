Imports System.ComponentModel

Partial Public Class VisibilityCondition
    ''' <summary>
    ''' Only these three condition properties count as a control change. Other property names are
    ''' ignored.
    ''' </summary>
    Private Sub ac(ss As Object, ee As PropertyChangedEventArgs)

        If ee.PropertyName = "Source" OrElse ee.PropertyName = "Value" OrElse ee.PropertyName = "Operator" Then
            RaiseEvent ControlChanged(False)
        End If
    End Sub
End Class
