' Builds failed Result objects. The string overload copies the given text. The exception overload
' also treats a purely numeric message as an HTTP status code and replaces it with a German user
' text for the known codes.
Imports Telvolia.SeltaVia.App.Core.Model

Public Class ServiceHelper

    Public Shared Function CreateErrorResult(error_message As String) As Result
        Dim result = New Result() With {
            .Success = False,
            .ErrorString = error_message
        }
        Return result
    End Function

    Public Shared Function CreateErrorResult(ex As Exception) As Result
        Dim result = New Result() With {
            .Success = False,
            .ErrorString = ex.Message
        }
        ' For example, the message "404" becomes the not-found text. The message "402", or any
        ' code not listed, such as "418", keeps the raw number as ErrorString.
        If IsNumeric(ex.Message) Then
            Select Case CInt(ex.Message)
                Case 400
                    result.ErrorString = "Ungültige Anforderung an die TELVOLIA Cloud. Bitte wenden Sie sich an den Support."
                Case 401
                    result.ErrorString = "Fehler beim Anmelden. Bitte prüfen Sie Ihre Zugangsdaten."
                Case 402
                Case 403
                    result.ErrorString = "Sie haben keinen Zugriff auf das gewünschte Objekt."
                Case 404
                    result.ErrorString = "Das gewünschte Objekt wurde nicht auf dem Server gefunden. Bittte aktualisieren Sie die aktuelle Ansicht."
                Case 500
                    result.ErrorString = "Es ist ein Fehler in der TELVOLIA Cloud aufgetreten. Bitte versuchen Sie es später erneut."
                Case Else
            End Select
        End If
        Return result
    End Function
End Class
