''' <summary>
''' Sets up the signature input with type code 15 and a pen image, enabling the required and styling
''' settings and turning off placeholder use.
''' </summary>
Public Class SignatureFormControl
        Inherits FormControlDesigner

        Public Sub New()
            MyBase.New()

            Type = 15
            Header = "Unterschrift"
            Category = CategoryTypeEnum.Input
            SetImage = "appbar_input_pen"
            ' The description says the signature is saved as an image file and can be discarded
            ' until the signer accepts it.
            Description = "Mit dem Unterschriftenbaustein kann der Benutzer mit dem Finger oder einem Stift direkt auf dem Bildschirm des Mobilgeräts unterschreiben. Das angezeigte Ergebnis kann so lange verworfen werden, bis der Unterschreibende mit dem Ergebnis zufrieden ist. Die Unterschrift wird als Bilddatei gespeichert. "
            ShowRequired = True
            UseInPlaceHolder = False
            Mode = TimeMode.None
        ShowStyling = True
    End Sub
    End Class
