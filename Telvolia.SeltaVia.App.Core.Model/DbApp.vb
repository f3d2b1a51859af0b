''' <summary>
''' Row shape for an SQLite table of stored apps, keyed by the string PrimaryKey rather than the
''' Guid Id, with a Json string column. IsDemo and IsBusiness default to False, and Username starts
''' as Nothing. Their accessors only store and return the backing fields.
''' </summary>
Public Class DbApp

    <SQLite.PrimaryKey>
    Public Property PrimaryKey As String

    Public Property Id As Guid

    Public Property ModifiedAt As DateTimeOffset

    Public Property Name As String

    Public Property Json As String

    Public Property IsDemo As Boolean
        Get
            Return _IsDemo
        End Get
        Set(value As Boolean)
            _IsDemo = value
        End Set
    End Property
    Private _IsDemo As Boolean = False

    Public Property IsBusiness As Boolean
        Get
            Return _IsBusiness
        End Get
        Set(value As Boolean)
            _IsBusiness = value
        End Set
    End Property
    Private _IsBusiness As Boolean = False

    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property
    Private _Username As String


End Class
