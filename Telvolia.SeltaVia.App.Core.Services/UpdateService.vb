Imports System.ComponentModel
Imports System.Net
Imports System.Xml
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net

''' <summary>
''' Checks a server for a newer build and downloads the installer, reporting back through the
''' Progress and Complete events. DownloadUpdate sets _dlFile and _execute, and DownloadCompleted
''' reads them later. Because of that shared state, each instance should run one download at a time.
''' </summary>
Public Class UpdateService

    Public Event Progress(percentage As Integer, received As Long, total As Long)
    Public Event Complete(updateScript As String)

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(UpdateService))
    Private _dlFile As String = String.Empty
    Private _execute As Boolean = False
    ''' <summary>
    ''' The update server's folder, read once from the environment variable TELVOLIA_UPDATE_BASE_URI when it is set.
    ''' </summary>
    Private Shared ReadOnly UpdateAddress As String = If(Environment.GetEnvironmentVariable("TELVOLIA_UPDATE_BASE_URI"), "https://portal.example/Update/")

    ''' <summary>
    ''' Returns an Update whose fields stay at their defaults unless the server advertises a newer
    ''' version. Any exception (no ping reply, download error, missing node, bad date or version
    ''' text) ends in the empty catch, and the same default object is returned.
    ''' </summary>
    Public Function IsUpdateAvailable(current_version As String, app As String) As Update
        _logger.Debug("Checking for update")

        Dim update As New Update
        Dim updateFile As String = "DalnoFenUpdate2.xml"

        Try
            ' A one-second ping to the server host gates the whole check. When there is no reply,
            ' the check is skipped.
            If My.Computer.Network.Ping(New Uri(UpdateAddress).Host, 1000) Then

                Dim destinationFile As String = IO.Path.Combine(IO.Path.GetTempPath(), updateFile)
                ' My.Computer.Network.DownloadFile without an overwrite flag throws if the target
                ' exists, so any earlier copy is deleted first.
                If IO.File.Exists(destinationFile) Then
                    IO.File.Delete(destinationFile)
                End If

                My.Computer.Network.DownloadFile(UpdateAddress & updateFile,
                                                 destinationFile)

                Dim appVersion As String = My.Application.Info.Version.ToString()

                Dim xmlDoc As New XmlDocument
                ' With no resolver, loading the document cannot fetch external DTDs or entities.
                xmlDoc.XmlResolver = Nothing

                xmlDoc.Load(destinationFile)

                Dim updateVersion As XmlNode = xmlDoc.SelectSingleNode("/AppDesigner/Version")
                Dim updateRequired As XmlNode = xmlDoc.SelectSingleNode("/AppDesigner/Required")
                Dim updateRelease As XmlNode = xmlDoc.SelectSingleNode("/AppDesigner/Release")

                ' A missing node makes SelectSingleNode return Nothing, so dereferencing it throws
                ' and the method returns the default Update.
                Dim updateVersionString As String = updateVersion.InnerText
                Dim updateRequiredBoolean As Boolean = CBool(updateRequired.InnerText)
                Dim updateReleaseDateTime As DateTime = DateTime.Parse(updateRelease.InnerText)

                If Not String.IsNullOrWhiteSpace(updateVersionString) AndAlso
                   Not String.IsNullOrWhiteSpace(appVersion) Then

                    Dim availableVersion As New Version(updateVersionString)
                    Dim runningVersion As New Version(appVersion)

                    If availableVersion.CompareTo(runningVersion) > 0 Then
                        update.Available = True
                        update.Required = updateRequiredBoolean
                        update.Version = updateVersionString
                        update.Release = updateReleaseDateTime
                        update.Current = appVersion
                        update.Size = 0

                        update.Download = UpdateAddress & "DalnoFenSetup2.exe"
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return update
    End Function

    ''' <summary>
    ''' Returns as soon as the download starts. The Progress event fires during the transfer and the
    ''' Complete event after it, from the WebClient callbacks.
    ''' </summary>
    Public Sub DownloadUpdate(execute As Boolean, link As String, Optional path As String = "")

        _execute = execute

        If String.IsNullOrWhiteSpace(path) Then
            path = IO.Path.GetTempPath()
        End If

        Dim client As New WebClient()

        AddHandler client.DownloadProgressChanged, AddressOf DownloadProgress
        AddHandler client.DownloadFileCompleted, AddressOf DownloadCompleted

        _dlFile = IO.Path.Combine(path, "DalnoFenSetup2.exe")
        If IO.File.Exists(_dlFile) Then
            IO.File.Delete(_dlFile)
        End If

        client.DownloadFileAsync(New Uri(link), _dlFile)

    End Sub

    ''' <summary>
    ''' TotalBytesToReceive is -1 when the server sends no content length.
    ''' </summary>
    Private Sub DownloadProgress(sender As Object, e As DownloadProgressChangedEventArgs)
        RaiseEvent Progress(e.ProgressPercentage, e.BytesReceived, e.TotalBytesToReceive)
    End Sub

    ''' <summary>
    ''' When execute was requested, writes a batch file that runs the downloaded installer and
    ''' passes its path to Complete; otherwise Complete gets an empty string.
    ''' </summary>
    Private Sub DownloadCompleted(sender As Object, e As AsyncCompletedEventArgs)

        Try
            Dim outputFile As String = String.Empty

            If _execute Then

                Try
                    outputFile = IO.Path.Combine(IO.Path.GetTempPath(), "update.bat")
                    ' File.Delete does not throw for a missing file, so the appends that follow
                    ' always start a fresh script.
                    IO.File.Delete(outputFile)
                    IO.File.AppendAllText(outputFile, "@echo off")
                    IO.File.AppendAllText(outputFile, Environment.NewLine)
                    ' The quotes keep a path containing spaces as a single command.
                    IO.File.AppendAllText(outputFile, """" & _dlFile & """")
                Catch ex As Exception
                    _logger.Error("Exception", ex)
                End Try

            End If

            RaiseEvent Complete(outputFile)

        Catch ex As Exception
            _logger.Error("Exception on writing update script", ex)
        End Try

    End Sub

End Class
