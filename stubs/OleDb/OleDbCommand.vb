' Stand-in for System.Data.OleDb.OleDbCommand and OleDbParameter, which Mono does not implement:
' the same SQL runs on SQLite through Mono.Data.Sqlite, its "?" markers bound in order to the
' parameters added. Only the members that OleDbDataAccess calls. Compiled into BusinessSysLog on
' non-Windows builds.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits DbCommand

        Friend ReadOnly Inner As SqliteCommand
        Private cn As OleDbConnection
        Private tr As OleDbTransaction

        Public Sub New(commandText As String)
            Inner = New SqliteCommand(commandText)
        End Sub

        ''' <summary>Takes the parameters OleDbDataAccess makes (OleDbParameter) as SQLite's.</summary>
        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                ' A new wrapper is returned on each call. The real Parameters is a single
                ' collection holding the added parameter objects themselves.
                Return New OleDbParameterCollection(Inner.Parameters)
            End Get
        End Property

        Public Overrides Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property
        Public Overrides Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property
        Public Overrides Property CommandType As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(value As CommandType)
                Inner.CommandType = value
            End Set
        End Property
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return Inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                Inner.UpdatedRowSource = value
            End Set
        End Property
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return cn
            End Get
            Set(value As DbConnection)
                cn = CType(value, OleDbConnection)
                Inner.Connection = cn?.Inner
            End Set
        End Property
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return tr
            End Get
            Set(value As DbTransaction)
                tr = CType(value, OleDbTransaction)
                Inner.Transaction = tr?.Inner
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return Inner.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return Inner.ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Overrides Sub Cancel()
            Inner.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            Inner.Prepare()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            Me.inner = inner
        End Sub

        Public Function Add(p As IDataParameter) As Integer
            ' Only the name and value are copied into a new SqliteParameter. DbType, Direction and
            ' later changes to the given parameter never reach the command, unlike the real Add,
            ' which keeps the object.
            Return inner.Add(New SqliteParameter(p.ParameterName, p.Value))
        End Function
    End Class

    Public Class OleDbParameter
        Implements IDataParameter

        ''' <summary>
        ''' DbType is not set from the value here, unlike the real OleDbParameter constructor, which
        ''' infers it from the value's type.
        ''' </summary>
        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Property ParameterName As String Implements IDataParameter.ParameterName
        Public Property Value As Object Implements IDataParameter.Value
        Public Property DbType As DbType Implements IDataParameter.DbType
        Public Property Direction As ParameterDirection = ParameterDirection.Input Implements IDataParameter.Direction
        Public ReadOnly Property IsNullable As Boolean Implements IDataParameter.IsNullable
        Public Property SourceColumn As String Implements IDataParameter.SourceColumn
        Public Property SourceVersion As DataRowVersion = DataRowVersion.Current Implements IDataParameter.SourceVersion
    End Class

End Namespace
