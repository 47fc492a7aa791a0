' Defines a data-access contract built only on the provider-neutral System.Data interfaces, so
' callers never depend on a specific database driver. Results come back as DataSet, scalar Object,
' IDataReader or affected-row count. Parameters and transactions are also obtained through the
' contract, and the IDbTransaction returned by OttieniTransazione is the type the transactional
' SalvaDataset and EseguiNonQuery overloads accept.
Imports System.Data
Imports System.Data.Common

Public Interface IBaseDataAccess
#Region "Proprietà"
       Property sConn() As String
       ReadOnly Property NomeDataBase() As String
#End Region

#Region "Main method"
       ''' <summary>
       ''' The Boolean result pairs with the ByRef ErrEx argument, which gives implementations a way
       ''' to hand back the exception behind a failure.
       ''' </summary>
       Function VerificaConnessione(ByRef ErrEx As Exception) As Boolean
	Function SalvaDataset(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception) As Boolean
       ''' <summary>
       ''' The extra UpdateSQL, InsertSQL and DeleteSQL strings let the caller supply the write
       ''' statements explicitly alongside the sSQL statement.
       ''' </summary>
       Function SalvaDataset(Transazione As IDbTransaction, sSQL As String, ds As DataSet, ByRef ErrEx As Exception, UpdateSQL As String, InsertSQL As String, DeleteSQL As String) As Boolean
		Function SalvaDataset(ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception) As Boolean
	Function SalvaDataset(ByVal sSQL As String, ByVal ds As DataSet, ByRef ErrEx As Exception, UpdateSQL As String, InsertSQL As String, DeleteSQL As String) As Boolean
		''' <summary>
		''' With ParamArray, callers may pass zero or more parameters, and the overload without
		''' cmdType leaves the command type to the implementation.
		''' </summary>
		Function OttieniDataSet(ByVal sSQL As String, ByVal FillSchema As Boolean, ByVal ParamArray params() As IDataParameter) As DataSet
	Function OttieniDataSet(ByVal sSQL As String, ByVal FillSchema As Boolean, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As DataSet
	Function EseguiNonQuery(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Integer
	Function EseguiNonQuery(ByVal Transazione As IDbTransaction, ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Integer
	Function EseguiNonQuery(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Integer
	Function EseguiNonQuery(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Integer
	Function EseguiScalar(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As Object
	Function EseguiScalar(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As Object
	Function EseguiReader(ByVal sSQL As String, ByVal ParamArray params() As IDataParameter) As IDataReader
	Function EseguiReader(ByVal sSQL As String, ByVal cmdType As CommandType, ByVal ParamArray params() As IDataParameter) As IDataReader
	''' <summary>
	''' The IDataParameter built here is meant for the ParamArray of the query methods above.
	''' </summary>
	Function OttieniParametro(ByVal Nome As String, ByVal Valore As Object) As IDataParameter
	Function OttieniTransazione() As IDbTransaction
#End Region

End Interface
