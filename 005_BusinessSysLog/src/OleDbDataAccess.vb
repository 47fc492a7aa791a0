Imports System.Data.Common
Imports System.Data.OleDb

''' <summary>
''' The data layer over OLE DB. Each call opens its own connection from sConn; the reader keeps its
''' connection until it is closed, and a transaction keeps its connection until it is committed or
''' rolled back. Parameters are bound in order to the "?" markers of the SQL.
''' </summary>
Public Class OleDbDataAccess
    Implements IBaseDataAccess

    ''' <summary>
    ''' Connections are made from this string on each call. Changing sConn affects only later calls;
    ''' an open transaction keeps the connection it already has.
    ''' </summary>
    Private m_sConn As String

    Public Sub New(ByVal sConn As String)
        m_sConn = sConn
    End Sub

#Region "Proprietà"

    Public Property sConn() As String Implements IBaseDataAccess.sConn
        Get
            Return m_sConn
        End Get
        Set(value As String)
            m_sConn = value
        End Set
    End Property

    Public ReadOnly Property NomeDataBase() As String Implements IBaseDataAccess.NomeDataBase
        Get
            ' Connection string keys are matched without regard to case. "Initial
            ' Catalog=dbLogger;Data Source=x" gives "dbLogger", and an absent catalog gives "".
            Dim csb As New DbConnectionStringBuilder()
            Dim nome As Object = Nothing
            csb.ConnectionString = m_sConn
            csb.TryGetValue("Initial Catalog", nome)
            Return If(nome, "").ToString
        End Get
    End Property

#End Region

#Region "Main method"

    ''' <summary>
    ''' The connection is opened and closed at once. A failure is reported through ErrEx and False
    ''' rather than thrown.
    ''' </summary>
    Public Function VerificaConnessione(ByRef ErrEx As Exception) As Boolean Implements IBaseDataAccess.VerificaConnessione
        Try
            Using cn As New OleDbConnection(m_sConn)
                cn.Open()
            End Using
            Return True
        Catch ex As Exception
            ErrEx = ex
            Return False
        End Try
    End Function

    Public Function SalvaDataset(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception) As Boolean Implements IBaseDataAccess.SalvaDataset
        ' Empty custom SQL leaves all three commands as the command builder makes them.
        Return SalvaDataset(Transazione, sSQL, ds, ErrEx, "", "", "")
    End Function

    ''' <summary>
    ''' The update, insert and delete commands are built from sSQL; a non-empty UpdateSQL, InsertSQL
    ''' or DeleteSQL replaces that command's text and takes the same parameters in the same order.
    ''' </summary>
    Public Function SalvaDataset(Transazione As IDbTransaction, sSQL As String, ds As DataSet, ByRef ErrEx As Exception, UpdateSQL As String, InsertSQL As String, DeleteSQL As String) As Boolean Implements IBaseDataAccess.SalvaDataset
        Try
            ' The select runs with no parameters, on the caller's transaction. The builder derives
            ' the other commands from its result, which ADO.NET builders can do only for a
            ' single-table select that returns a key column.
            Using da As New OleDbDataAdapter(CreaComando(Transazione, sSQL, CommandType.Text, {}))
                Using cb As New OleDbCommandBuilder(da)
                    da.UpdateCommand = cb.GetUpdateCommand()
                    da.InsertCommand = cb.GetInsertCommand()
                    da.DeleteCommand = cb.GetDeleteCommand()
                    For Each cmd As OleDbCommand In {da.UpdateCommand, da.InsertCommand, da.DeleteCommand}
                        ' The built commands do not take the select's transaction by themselves. A
                        ' command run on a connection with a pending local transaction but without
                        ' that transaction set fails.
                        cmd.Transaction = da.SelectCommand.Transaction
                    Next
                    If UpdateSQL <> "" Then da.UpdateCommand.CommandText = UpdateSQL
                    If InsertSQL <> "" Then da.InsertCommand.CommandText = InsertSQL
                    If DeleteSQL <> "" Then da.DeleteCommand.CommandText = DeleteSQL
                    ' Only the first table is saved, row by row according to RowState. Any
                    ' exception, a concurrency violation included, comes back through ErrEx, and
                    ' the transaction is left to the caller.
                    da.Update(ds.Tables(0))
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrEx = ex
            Return False
        End Try
    End Function

    Public Function SalvaDataset(ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception) As Boolean Implements IBaseDataAccess.SalvaDataset
        Return SalvaDataset(sSQL, ds, ErrEx, "", "", "")
    End Function

    ''' <summary>
    ''' The save runs in a transaction of its own: it is committed when the save succeeds and rolled
    ''' back when it fails. If no transaction can be opened, nothing is saved and the error goes to
    ''' ErrEx.
    ''' </summary>
    Public Function SalvaDataset(ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception, UpdateSQL As String, InsertSQL As String, DeleteSQL As String) As Boolean Implements IBaseDataAccess.SalvaDataset
        Dim tr As IDbTransaction = Nothing
        Try
            tr = OttieniTransazione()
        Catch ex As Exception
            ErrEx = ex
            Return False
        End Try
        ' The connection is taken before ending the transaction, because OLE DB transactions
        ' report no connection after Commit or Rollback.
        Dim cn As IDbConnection = tr.Connection
        Dim ok As Boolean = SalvaDataset(tr, sSQL, ds, ErrEx, UpdateSQL, InsertSQL, DeleteSQL)
        If ok Then tr.Commit() Else tr.Rollback()
        cn.Close()
        Return ok
    End Function

    Public Function OttieniDataSet(ByVal sSQL As String, ByVal FillSchema As Boolean, ByVal ParamArray params() As IDataParameter) As DataSet Implements IBaseDataAccess.OttieniDataSet
        Return OttieniDataSet(sSQL, FillSchema, CommandType.Text, params)
    End Function

    Public Function OttieniDataSet(ByVal sSQL As String, ByVal FillSchema As Boolean, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As DataSet Implements IBaseDataAccess.OttieniDataSet
        Dim ds As New DataSet()
        Using cmd As OleDbCommand = CreaComando(Nothing, sSQL, cmdType, params)
            Using da As New OleDbDataAdapter(cmd)
                ' FillSchema first adds key and column constraints, so the loaded tables carry
                ' primary keys.
                If FillSchema Then da.FillSchema(ds, SchemaType.Source)
                da.Fill(ds)
            End Using
            ' Fill leaves an already open connection open, and disposing the command does not
            ' close it, so it is closed here.
            cmd.Connection.Close()
        End Using
        Return ds
    End Function

    Public Function EseguiNonQuery(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Integer Implements IBaseDataAccess.EseguiNonQuery
        Return EseguiNonQuery(Transazione, sSQL, CommandType.Text, params)
    End Function

    ''' <summary>
    ''' With a transaction, the command runs on that transaction's connection, which stays open for
    ''' the caller. Without one, the connection opened for this call is closed in Finally, even when
    ''' the statement throws. The result is the number of affected rows.
    ''' </summary>
    Public Function EseguiNonQuery(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Integer Implements IBaseDataAccess.EseguiNonQuery
        Using cmd As OleDbCommand = CreaComando(Transazione, sSQL, cmdType, params)
            Try
                Return cmd.ExecuteNonQuery()
            Finally
                If Transazione Is Nothing Then cmd.Connection.Close()
            End Try
        End Using
    End Function

    Public Function EseguiNonQuery(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Integer Implements IBaseDataAccess.EseguiNonQuery
        Return EseguiNonQuery(Nothing, sSQL, CommandType.Text, params)
    End Function

    Public Function EseguiNonQuery(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Integer Implements IBaseDataAccess.EseguiNonQuery
        Return EseguiNonQuery(Nothing, sSQL, cmdType, params)
    End Function

    Public Function EseguiScalar(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Object Implements IBaseDataAccess.EseguiScalar
        Return EseguiScalar(sSQL, CommandType.Text, params)
    End Function

    Public Function EseguiScalar(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Object Implements IBaseDataAccess.EseguiScalar
        Using cmd As OleDbCommand = CreaComando(Nothing, sSQL, cmdType, params)
            Try
                ' ExecuteScalar gives the first column of the first row, or Nothing when the query
                ' returns no rows.
                Return cmd.ExecuteScalar()
            Finally
                cmd.Connection.Close()
            End Try
        End Using
    End Function

    Public Function EseguiReader(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As IDataReader Implements IBaseDataAccess.EseguiReader
        Return EseguiReader(sSQL, CommandType.Text, params)
    End Function

    ''' <summary>Closing the reader closes its connection.</summary>
    Public Function EseguiReader(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As IDataReader Implements IBaseDataAccess.EseguiReader
        ' No Using here: the command and its connection must outlive this method, and the reader
        ' closes the connection. If execution throws, the connection is closed and the exception
        ' rethrown.
        Dim cmd As OleDbCommand = CreaComando(Nothing, sSQL, cmdType, params)
        Try
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cmd.Connection.Close()
            Throw
        End Try
    End Function

    Public Function OttieniParametro(ByVal Nome As String, ByVal Valore As Object) As IDataParameter Implements IBaseDataAccess.OttieniParametro
        ' A Nothing value is sent as DBNull.Value, which stores SQL NULL, as the data-layer test
        ' checks for NOMINATIVO.
        Return New OleDbParameter(Nome, If(Valore, DBNull.Value))
    End Function

    ''' <summary>A transaction on a connection of its own, which stays open until the caller ends it.</summary>
    Public Function OttieniTransazione() As IDbTransaction Implements IBaseDataAccess.OttieniTransazione
        ' Commit and Rollback leave this connection open. The caller must read
        ' Transazione.Connection before ending the transaction and close it afterwards, as the
        ' SalvaDataset without a transaction does.
        Dim cn As New OleDbConnection(m_sConn)
        cn.Open()
        Return cn.BeginTransaction()
    End Function

#End Region

    ''' <summary>
    ''' A command on the transaction's connection, or on a new open connection when there is no
    ''' transaction, with the parameters added in the order of the "?" markers.
    ''' </summary>
    Private Function CreaComando(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal cmdType As CommandType, ByVal params() As IDataParameter) As OleDbCommand
        Dim cmd As New OleDbCommand(sSQL)
        cmd.CommandType = cmdType
        If Transazione Is Nothing Then
            cmd.Connection = New OleDbConnection(m_sConn)
            ' The caller owns this newly opened connection and must close it; each caller here
            ' does so after use.
            cmd.Connection.Open()
        Else
            ' A transaction from another provider fails this cast with InvalidCastException.
            cmd.Connection = CType(Transazione.Connection, OleDbConnection)
            cmd.Transaction = CType(Transazione, OleDbTransaction)
        End If
        ' A ParamArray argument given explicitly as Nothing arrives as Nothing, so it is checked
        ' here.
        If params IsNot Nothing Then
            For Each p As IDataParameter In params
                cmd.Parameters.Add(p)
            Next
        End If
        Return cmd
    End Function

End Class
