' Supplies default images as PNG bytes. Each method loads a fixed pack URI image from a UI
' assembly's resources, re-encodes it through a PNG encoder into memory and returns the bytes. On
' any failure it returns Nothing.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Xml.Serialization
Imports Telvolia.SeltaVia.App.Core.Model

<XmlType([Namespace]:="https://devops-portal.example/MetaApp")>
Public Class Resources
    Public Shared Function GetDefaultIcon() As Byte()
        Try
            ' If the pack URI cannot be resolved or the image is missing, the exception goes to
            ' the Catch and the caller receives Nothing, so callers must check.
            Dim uri As New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/program_logo32.png")
            Dim bmp As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage(uri)

            Dim enc As System.Windows.Media.Imaging.BitmapEncoder = New System.Windows.Media.Imaging.PngBitmapEncoder()
            enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp))
            ' The bytes are a fresh PNG encoding of the decoded frame, not a byte copy of the
            ' stored resource.
            Using m As New MemoryStream
                enc.Save(m)
                Return m.ToArray()
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetDefaultLogo() As Byte()
        Try
            ' Uses the same steps as GetDefaultIcon with a different image, and fails the same
            ' way.
            Dim uri As New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/cc_logo_kleiner.png")
            Dim bmp As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage(uri)

            Dim enc As System.Windows.Media.Imaging.BitmapEncoder = New System.Windows.Media.Imaging.PngBitmapEncoder()
            enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp))
            Using m As New MemoryStream
                enc.Save(m)
                Return m.ToArray()
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
