''' <summary>
''' HTTP verb of a portal request (TelvoliaService.CreateWebApi*Request*).
''' </summary>
Public Enum HttpMethodEnum
    GetMethod
    PostMethod
    PutMethod
    DeleteMethod
End Enum
