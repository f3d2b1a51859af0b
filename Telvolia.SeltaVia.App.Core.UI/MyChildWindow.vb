' A modal ChildWindow that lets key presses made while Alt is held continue routing.
Imports System.Windows.Input
Imports Xceed.Wpf.Toolkit

Public Class MyChildWindow
    Inherits ChildWindow

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        ' The base handling runs first so that its Handled flag can be cleared afterwards.
        MyBase.OnPreviewKeyDown(e)
        If IsModal Then
            If Keyboard.IsKeyDown(Key.LeftAlt) OrElse Keyboard.IsKeyDown(Key.RightAlt) Then
                e.Handled = False
            End If
        End If
    End Sub
End Class
