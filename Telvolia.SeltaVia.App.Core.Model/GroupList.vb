' Named list of Group objects with no members of its own.
Imports Newtonsoft.Json

#Region "GroupList"

Public Class GroupList
    Inherits List(Of Group)

End Class

#End Region
