Imports System.Data.OleDb

''' <summary>
''' The ERP database calls over the shared connection (Module1.db). A call given a transaction runs
''' in it; a call without one reopens the connection when a pass has closed it.
''' </summary>
Public Class DataAccess

    Private mConnection As OleDbConnection

    Public Sub New(ByVal lConnection As OleDbConnection)
        mConnection = lConnection
    End Sub

    Private Function NewCommand(ByVal lSql As String, ByVal lTrans As OleDbTransaction, ByVal lTimeout As Integer) As OleDbCommand
        If lTrans Is Nothing AndAlso mConnection.State = ConnectionState.Closed Then mConnection.Open()
        Dim lCmd As New OleDbCommand(lSql, mConnection, lTrans)
        lCmd.CommandTimeout = lTimeout
        Return lCmd
    End Function

    Public Function ExecuteDataReader(ByVal lSql As String, Optional ByVal lTrans As OleDbTransaction = Nothing) As OleDbDataReader
        Return NewCommand(lSql, lTrans, 30).ExecuteReader()
    End Function

    Public Function InsertUpdateDeleteRecord(ByVal lSql As String, Optional ByVal lTimeout As Integer = 30) As Integer
        Return NewCommand(lSql, Nothing, lTimeout).ExecuteNonQuery()
    End Function

    Public Function InsertUpdateDeleteRecord(ByVal lSql As String, ByVal lTrans As OleDbTransaction, Optional ByVal lTimeout As Integer = 30) As Integer
        Return NewCommand(lSql, lTrans, lTimeout).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The first column of the first row as an Integer; 0 when there is no row or it is NULL.
    ''' </summary>
    Public Function GetRecordsCount(ByVal lSql As String, Optional ByVal lTrans As OleDbTransaction = Nothing) As Integer
        Dim lValue As Object = NewCommand(lSql, lTrans, 30).ExecuteScalar()
        If lValue Is Nothing OrElse IsDBNull(lValue) Then Return 0
        Return CInt(lValue)
    End Function

    Public Function GetDataTable(ByVal lSql As String) As DataTable
        Dim lTable As New DataTable
        Dim lAdapter As New OleDbDataAdapter(NewCommand(lSql, Nothing, 30))
        lAdapter.Fill(lTable)
        Return lTable
    End Function

End Class
