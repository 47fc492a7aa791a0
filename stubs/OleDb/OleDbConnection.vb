' Stand-in for System.Data.OleDb.OleDbConnection and OleDbTransaction (OLE DB to SQL Server), which
' Mono does not implement. The connection opens the SQLite file <Initial Catalog>.db in the
' program's folder (where BusinessSysLog.exe is) through Mono.Data.Sqlite; Data Source, User ID
' and Password are not needed.
' Only the members that OleDbDataAccess calls. Compiled into BusinessSysLog on non-Windows builds.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(connectionString As String)
            Dim csb As New DbConnectionStringBuilder()
            Dim catalogo As Object = Nothing
            csb.ConnectionString = connectionString
            csb.TryGetValue("Initial Catalog", catalogo)
            ' The real OleDbConnection rejects a connection string without a Provider keyword.
            ' Here no provider is required, and only Initial Catalog is read.
            Inner = New SqliteConnection("Data Source=" & Path.Combine(Path.GetDirectoryName(GetType(OleDbConnection).Assembly.Location), catalogo & ".db"))
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Setting this later does not change the file that was already chosen, unlike the real
        ''' class, which uses the new string at the next Open.
        ''' </summary>
        Public Overrides Property ConnectionString As String
        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return New OleDbTransaction(Me, Inner.BeginTransaction(isolationLevel))
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("") With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly cn As OleDbConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(cn As OleDbConnection, inner As SqliteTransaction)
            Me.cn = cn
            Me.Inner = inner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                ' This still returns the connection after Commit or Rollback, where the real
                ' OleDbTransaction gives Nothing.
                Return cn
            End Get
        End Property
        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

End Namespace
