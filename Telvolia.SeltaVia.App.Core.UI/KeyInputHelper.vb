Imports System.Text.RegularExpressions


Imports DalnoFen.Types

Public Class KeyInputHelper
    ''' <summary>
    ''' The whole text must match. Most modes need at least one character, while IsPhoneNumber also
    ''' accepts empty text. Other modes accept anything.
    ''' </summary>
    Public Shared Function IsAllowed(text As String, mode As TextboxMode)
        Select Case mode
            Case TextboxMode.IsDouble, TextboxMode.IsCurrency
                Dim regex As New Regex("^[0-9.\-]+$") 'Regex that matches allowed text
                Return regex.IsMatch(text)

            Case TextboxMode.IsNumber, TextboxMode.IsNumeric
                Dim regex As New Regex("^[0-9]+$") 'Regex that matches allowed text
                Return regex.IsMatch(text)

            Case TextboxMode.IsPhoneNumber
                Dim regex As New Regex("^[0-9-+s()*#N/,;.]*$") 'Regex that matches allowed text
                Return regex.IsMatch(text)

            Case Else
                Return True
        End Select
    End Function
End Class
