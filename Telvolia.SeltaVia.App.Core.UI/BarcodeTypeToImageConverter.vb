' Maps a barcode type name to a GIF image in the UI assembly's Images folder, loaded through a
' pack URI. ConvertBack does not reverse that mapping: it turns a colour given as empty, as an
' HTML string or as a WPF Color into a System.Drawing.Color.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DalnoFen.Types

<Localizability(System.Windows.LocalizationCategory.NeverLocalize)>
Public NotInheritable Class BarcodeTypeToImageConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim imgSrc = New BitmapImage()
        ' UriSource is set between BeginInit and EndInit so the bitmap loads once, when EndInit
        ' runs. CStr(value) must be a member name or number of the enum, since any other text
        ' makes Enum.Parse throw.
        imgSrc.BeginInit()
        ' Only these three members set UriSource. For any other member, no image is
        ' returned.
        Select Case [Enum].Parse(GetType(DalnoFen.Types.BarcodeTypesEnum), CStr(value))
            Case BarcodeTypesEnum.QrCode
                imgSrc.UriSource = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/qrcode.gif")
            Case BarcodeTypesEnum.Datamatrix
                imgSrc.UriSource = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/dm.gif")
            Case BarcodeTypesEnum.Code128
                imgSrc.UriSource = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/barcode.gif")
            Case Else
                Return Nothing
        End Select
        imgSrc.EndInit()

        Return imgSrc
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If value Is Nothing Then
            Return System.Drawing.Color.White
        ElseIf TypeOf (value) Is String Then
            ' Nothing, empty text and whitespace all give White.
            If String.IsNullOrWhiteSpace(CStr(value)) Then
                Return System.Drawing.Color.White
            Else
                ' FromHtml reads forms such as "#FF0000", which gives red, or a known colour name.
                Return ColorTranslator.FromHtml(CStr(value))
            End If
        ElseIf TypeOf (value) Is System.Windows.Media.Color Then
            Dim wmc As System.Windows.Media.Color = DirectCast(value, System.Windows.Media.Color)
            ' Channels are copied one to one, so alpha survives the conversion.
            Return System.Drawing.Color.FromArgb(wmc.A, wmc.R, wmc.G, wmc.B)
        Else
            ' Any other input type throws.
            Throw New NotImplementedException
        End If
    End Function
End Class
