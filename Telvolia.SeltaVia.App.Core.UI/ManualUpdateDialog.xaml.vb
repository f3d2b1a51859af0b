''' <summary>
''' Opens the clicked hyperlink's NavigateUri through the shell's default handler and marks the
''' click handled; the button closes the dialog.
''' </summary>
Public Class ManualUpdateDialog

    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(DirectCast(sender, System.Windows.Documents.Hyperlink).NavigateUri.AbsoluteUri) With {.UseShellExecute = True})
        e.Handled = True
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
