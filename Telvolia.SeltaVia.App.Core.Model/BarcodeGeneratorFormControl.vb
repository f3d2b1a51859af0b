''' <summary>
''' Designer entry for a barcode generator control. The constructor sets its type, header, German
''' description, Input category and icon key. It hides the min/max, required, timestamp, dataset and
''' read-only options.
''' </summary>
Public Class BarcodeGeneratorFormControl
    Inherits FormControlDesigner

    Sub New()
        Type = DalnoFen.Types.FormControlType.BarcodeGenerator
        Header = "Barcode Generator"
        Category = DalnoFen.Types.CategoryTypeEnum.Input
        SetImage = "appbar_barcode"
        Description = "Mit dem Barcode-Generator kann der Benutzer Barcodes und QR/Datamatrix-Codes erstellen."
        ShowMinMax = False
        ShowRequired = False
        ShowTimeStamp = False
        Mode = DalnoFen.Types.TimeMode.None
        CanDataSet = False
        ShowReadOnly = False
    End Sub

End Class
