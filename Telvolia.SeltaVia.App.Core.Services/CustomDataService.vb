Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Types
Imports Newtonsoft.Json

Public Class CustomDataService

    ''' <summary>
    ''' Falls back to an empty dictionary when element is Nothing, when CustomData is blank or
    ''' whitespace, or when deserialization throws. Exceptions are swallowed, so a malformed value
    ''' or an unknown enum key gives no error to the caller.
    ''' </summary>
    Public Shared Function GetCustomDataDictionary(element As FormControlDesigner) As Dictionary(Of CustomDataEnum, String)
        Dim customData As New Dictionary(Of CustomDataEnum, String)

        Try
            If element IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(element.CustomData) Then
                customData = JsonConvert.DeserializeObject(Of Dictionary(Of CustomDataEnum, String))(element.CustomData)
            End If
        Catch ex As Exception

        End Try

        Return customData
    End Function

End Class
