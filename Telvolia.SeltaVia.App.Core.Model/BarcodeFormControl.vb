' Defines an input-category barcode control with three text-mode flags that all share one TextMode
' value. The constructor fills in designer metadata and turns on the min/max, required, data-set
' and styling settings. IsNumber, IsMultiline and IsCapsOnly each read and write that same
' TextMode, so at most one of them is true at a time. None of them is true in single-line mode.
Imports DalnoFen.Types
Public Class BarcodeFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Barcode
        Me.Header = "Barcode / QR-Code"
        Me.Category = CategoryTypeEnum.Input
        Me.SetImage = "appbar_barcodescan"
        Me.Description = "Mit dem Barcode-Scanner kann der Benutzer Barcodes und QR-Codes mit der Kamera des Mobilgerätes scannen. Der gescannte Wert wird in die App übernommen." & vbCrLf &
                         "Der Baustein eignet sich besonders gut für die Identifikation von Inventar, Produkten und anderen gekennzeichneten Objekten."
        Me.ShowMinMax = True
        Me.ShowRequired = True
        Me.Mode = TimeMode.None
        Me.CanDataSet = True
        Me.ShowStyling = True
  End Sub
    ''' <summary>
    ''' Setting true switches to number mode once, raises a change notice for IsMultiline, and
    ''' appends a space to non-blank Content, so "42" becomes "42 ". Setting false returns any other
    ''' mode to single-line, so clearing IsNumber while the control is multiline also ends
    ''' multiline.
    ''' </summary>
    Public Property IsNumber As Boolean
        Get
            Return Me.TextMode = TextboxMode.IsNumber
        End Get
        Set(value As Boolean)
            If value Then
                If Not Me.TextMode = TextboxMode.IsNumber Then
                    Me.TextMode = TextboxMode.IsNumber
                    Me.Changed("IsMultiline")
                    If Not String.IsNullOrWhiteSpace(Me.Content) Then
                        Me.Content &= " "
                    End If
                End If
            Else
                If Not Me.TextMode = TextboxMode.IsSingleLine Then
                    Me.TextMode = TextboxMode.IsSingleLine
                    Me.Changed("IsMultiline")
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Works like IsNumber but raises its notice for IsNumber. Setting false likewise resets any
    ''' mode other than single-line, caps-only included.
    ''' </summary>
    Public Property IsMultiline As Boolean
        Get
            Return Me.TextMode = TextboxMode.IsMultiLine
        End Get
        Set(value As Boolean)
            If value Then
                If Not Me.TextMode = TextboxMode.IsMultiLine Then
                    Me.TextMode = TextboxMode.IsMultiLine
                    Me.Changed("IsNumber")
                End If
            Else
                If Not Me.TextMode = TextboxMode.IsSingleLine Then
                    Me.TextMode = TextboxMode.IsSingleLine
                    Me.Changed("IsNumber")
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same pattern, and both branches raise the change notice for IsNumber.
    ''' </summary>
    Public Property IsCapsOnly As Boolean
        Get
            Return Me.TextMode = TextboxMode.IsCapsOnly
        End Get
        Set(value As Boolean)
            If value Then
                If Not Me.TextMode = TextboxMode.IsCapsOnly Then
                    Me.TextMode = TextboxMode.IsCapsOnly
                    Me.Changed("IsNumber")
                End If
            Else
                If Not Me.TextMode = TextboxMode.IsSingleLine Then
                    Me.TextMode = TextboxMode.IsSingleLine
                    Me.Changed("IsNumber")
                End If
            End If
        End Set
    End Property
End Class
