Public Class NoPrisNotice
    ''' <summary>
    ''' Handles the ClickEvent of the Hyperlink
    ''' </summary>
    ''' <param name="sender">The Object which sends this Event</param>
    ''' <param name="e">The RoutedEventArgs</param>
    ''' <remarks>Das die allgemeine Hyperlink aufruf, nicht den gewünschten (aber wichtigen) Query-Parameter enthält, wird hier großalig
    '''          ein Process Start Aufruf benötigt
    '''</remarks>
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        ' The target is fixed here and handed to explorer.exe. The Hyperlink's own NavigateUri
        ' is not used, so editing the markup alone does not change the page.
        System.Diagnostics.Process.Start("explorer.exe", "https://www.vendor.example/preise/")
    End Sub

    ''' <summary>
    ''' Handles the Click-Event of the Close Button
    ''' </summary>
    ''' <param name="sender">The Object which sends this Event</param>
    ''' <param name="e">The RoutedEventArgs</param>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
