Imports System.IO
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net
Imports SQLite

Public Class DatabaseService
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(DatabaseService))

    Private _dbPath As String

    Private _connection As SQLiteAsyncConnection

    ''' <summary>
    ''' The connection is created on first access and reused afterwards. It reads _dbPath, so
    ''' _dbPath must be set before this property is first used.
    ''' </summary>
    Private ReadOnly Property GetConnection As SQLiteAsyncConnection
        Get
            If _connection Is Nothing Then
                _connection = New SQLiteAsyncConnection(_dbPath, True)
            End If

            Return _connection
        End Get
    End Property

    ''' <summary>
    ''' Schema version. When the stored version is lower, the constructor drops the DbApp table and
    ''' its cached apps, then records this value.
    ''' </summary>
    Private _version As Integer = 2

    ''' <summary>
    ''' Builds the DORNETOR\DalnoFen folder under the user's application data, then checks the
    ''' schema by blocking on each async call. Any failure is only logged, so the instance still
    ''' exists even if setup failed.
    ''' </summary>
    Sub New()
        Try
            Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORNETOR")
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If

            path = System.IO.Path.Combine(path, "DalnoFen")
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If

            _dbPath = System.IO.Path.Combine(path, "AppDesigner.db3")
            GetConnection.CreateTableAsync(Of DbVersion)().GetAwaiter().GetResult()
            Dim currentVersion As Integer = GetConnection.ExecuteScalarAsync(Of Integer)("SELECT Version FROM DbVersion").GetAwaiter().GetResult()
            ' A stored version of 1, for example, is below 2. DbApp is dropped, the version rows
            ' are cleared and a single row with 2 is written, so the scalar query reads one value
            ' next time.
            If currentVersion < _version Then
                GetConnection.DropTableAsync(Of DbApp)().GetAwaiter().GetResult()
                GetConnection.DeleteAllAsync(Of DbVersion)().GetAwaiter().GetResult()
                GetConnection.InsertOrReplaceAsync(New DbVersion() With {.Version = _version}).GetAwaiter().GetResult()
            End If

            ' This runs after any drop, so DbApp always exists with the current schema once setup
            ' succeeds.
            GetConnection.CreateTableAsync(Of DbApp)().GetAwaiter().GetResult()
        Catch ex As Exception
            _logger.Fatal("Exception", ex)
        End Try
    End Sub

    Public Sub Clear(ByVal username As String)
        ' Removes only the rows belonging to this username. Other users' cached apps stay.
        GetConnection.ExecuteAsync("DELETE FROM DbApp WHERE Username = ?", username).GetAwaiter().GetResult()
    End Sub

    Public Sub AddOrUpdateApp(id As Guid, name As String, modifiedAt As DateTimeOffset, json As String, is_demo As Boolean, is_template As Boolean, username As String)
        Dim db_app As New DbApp()
        db_app.Id = id
        db_app.Name = name
        db_app.ModifiedAt = modifiedAt
        db_app.Json = json
        db_app.IsDemo = is_demo
        db_app.IsBusiness = is_template
        db_app.Username = username
        ' The key joins the id, both flags and the username, for example "<guid>FalseTrue<user>".
        ' The same app id can therefore be stored once per flag combination and user.
        ' InsertOrReplace overwrites a row with an identical key. is_template is stored in
        ' IsBusiness.
        db_app.PrimaryKey = id.ToString() & is_demo.ToString() & is_template.ToString() & username

        GetConnection.InsertOrReplaceAsync(db_app).GetAwaiter().GetResult()
    End Sub

    Public Function GetAppSyncList(username As String) As List(Of DbApp)
        ' Regular apps exclude both flags. The demo and template lists each filter on their own
        ' flag only, so a row with both flags appears in both of them.
        Dim collection = GetConnection.Table(Of DbApp)().Where(Function(f) Not f.IsDemo AndAlso Not f.IsBusiness AndAlso f.Username = username).ToListAsync.GetAwaiter().GetResult()

        Return collection
    End Function

    Public Function GetAppsSyncDemoList(username As String) As List(Of DbApp)
        Dim collection = GetConnection.Table(Of DbApp)().Where(Function(f) f.IsDemo = True AndAlso f.Username = username).ToListAsync.GetAwaiter().GetResult()

        Return collection
    End Function

    Public Function GetAppsSyncTemplateList(username As String) As List(Of DbApp)
        Dim collection = GetConnection.Table(Of DbApp)().Where(Function(f) f.IsBusiness = True AndAlso f.Username = username).ToListAsync.GetAwaiter().GetResult()

        Return collection
    End Function

End Class
