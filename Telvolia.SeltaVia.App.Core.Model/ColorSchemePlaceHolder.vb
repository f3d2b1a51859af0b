''' <summary>
''' ColorScheme whose constructor sets an empty Guid id and empty title.
''' </summary>
Public NotInheritable Class ColorSchemePlaceHolder
    Inherits ColorScheme


    Public Sub New()
        MyBase.New()
        Me.Id = Guid.Empty
        Me.Title = String.Empty
    End Sub

End Class
