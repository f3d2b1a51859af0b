Imports Telvolia.SeltaVia.App.Core.Model

Public Class FormulaService

    ''' <summary>
    ''' Every path ends in the Catch, so the Result always has Success False. A null app or
    ''' formControl gives its own message; otherwise the message reports the function as not
    ''' implemented.
    ''' </summary>
    Public Function Validate(app As WorkflowAppDesigner, formControl As FormControlDesigner) As Result
        Dim result As New Result

        Try
            If app Is Nothing Then Throw New NullReferenceException("App darf nicht NULL sein.")
            If formControl Is Nothing Then Throw New NullReferenceException("FormControl darf nicht NULL sein.")

            Throw New Exception("Funktion nicht implementiert.")

        Catch ex As Exception
            result.Success = False
            result.ErrorString = ex.Message
        End Try

        Return result
    End Function

End Class
