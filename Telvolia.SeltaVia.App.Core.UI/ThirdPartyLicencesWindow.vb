' Opens each clicked licence hyperlink's address through the system shell.
Imports System.Windows

Public Class ThirdPartyLicencesWindow
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        Process.Start(New ProcessStartInfo(DirectCast(sender, Documents.Hyperlink).NavigateUri.AbsoluteUri))
        e.Handled = True
    End Sub
End Class
