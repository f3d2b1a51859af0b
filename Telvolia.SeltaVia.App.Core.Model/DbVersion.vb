''' <summary>
''' SQLite row whose integer primary key records a database version number.
''' </summary>
Public Class DbVersion

    <SQLite.PrimaryKey>
    Property Version As Integer

End Class
