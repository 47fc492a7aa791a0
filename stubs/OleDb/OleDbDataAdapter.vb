' Stand-in for System.Data.OleDb.OleDbDataAdapter and OleDbCommandBuilder, which Mono does not
' implement: DbDataAdapter and DbCommandBuilder do the work over the OleDbCommand stand-in (SQLite),
' the built commands taking "?" markers. Only the members that OleDbDataAccess calls. Compiled into
' BusinessSysLog on non-Windows builds.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(adapter As OleDbDataAdapter)
            DataAdapter = adapter
        End Sub

        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "?"
        End Function

        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
        End Sub
    End Class

End Namespace
