' Wraps ADO.NET calls against the SQL Server named by My.Settings.sqlConnectionString. Methods
' without a connection argument open, use and dispose their own connection for each call, while
' overloads that take a SqlConnection leave its lifetime to the caller. Some methods send the
' command as text when it starts with "select" and treat anything else as a stored procedure name;
' others always use a stored procedure. TestConnection builds on ExcecuteDataSet to check that the
' queue table has the TextData and RequestParameters columns.
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Server
Imports System.Data

Public Class SqlHelper
    Private Shared dsParams As DataSet
    Private Shared dsUnitTests As DataSet
    Private Shared hParameterIndexes As New Hashtable

    ' Methods for executing without opening a database connection. Not recommended. Creates a new connection just for executing one query
    Public Shared Function ExcecuteScalar(ByVal cmdText As String, ByVal ParamArray Parameters() As SqlParameter) As Object
        Using con As New Data.SqlClient.SqlConnection(My.Settings.sqlConnectionString)
            con.Open()
            Using cmd As SqlCommand = New SqlCommand(cmdText)
                ' The check is case-insensitive, e.g. "select count(*) from T" runs as text while
                ' "usp_runlog_start" runs as a stored procedure; leading spaces would make it a
                ' procedure name.
                If cmd.CommandText.ToLower.StartsWith("select") Then
                    cmd.CommandType = CommandType.Text
                Else
                    cmd.CommandType = CommandType.StoredProcedure
                End If
                ' With no parameters passed, the ParamArray is an empty array and nothing is
                ' added.
                For Each sp As SqlParameter In Parameters
                    cmd.Parameters.Add(sp)
                Next
                cmd.Connection = con
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Always treats cmdText as a stored procedure name and runs it on the caller's connection,
    ''' which must already be open.
    ''' </summary>
    Public Shared Function ExcecuteScalar(ByVal con As SqlConnection, ByVal cmdText As String, ByVal ParamArray Parameters() As SqlParameter) As Object
        Using cmd As SqlCommand = New SqlCommand(cmdText)
            cmd.CommandType = CommandType.StoredProcedure
            For Each sp As SqlParameter In Parameters
                cmd.Parameters.Add(sp)
            Next
            cmd.Connection = con
            Return cmd.ExecuteScalar()
        End Using
    End Function


    Public Shared Function ExcecuteNonQuery(ByVal cmdText As String, ByVal ParamArray Parameters() As SqlParameter) As Integer
        Using con As New Data.SqlClient.SqlConnection(My.Settings.sqlConnectionString)
            con.Open()
            Using cmd As SqlCommand = New SqlCommand(cmdText)
                ' Always a stored procedure; the return value is the affected row count reported
                ' for it.
                cmd.CommandType = CommandType.StoredProcedure
                For Each sp As SqlParameter In Parameters
                    cmd.Parameters.Add(sp)
                Next
                cmd.Connection = con
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Shared Function ExecuteDataTable(ByVal cmdText As String) As DataTable
        Dim dsReturn As New DataSet
        Using con As New Data.SqlClient.SqlConnection(My.Settings.sqlConnectionString)
            con.Open()
            ' Passing Nothing makes Parameters Nothing, which ExcecuteDataSet checks before adding
            ' any parameters.
            dsReturn = ExcecuteDataSet(con, cmdText, Nothing)
            ' The filled DataSet holds its rows in memory, so the returned table stays usable
            ' after the connection is disposed.
            Return dsReturn.Tables(0)
        End Using
    End Function

    ' Method for executing in the current context of a connection
    Public Shared Function ExcecuteDataSet(ByVal con As SqlConnection, ByVal cmdText As String, ByVal ParamArray Parameters() As SqlParameter) As DataSet
        ' Opens con only when it is Closed and never closes it, so the connection's lifetime stays
        ' with the caller.
        Dim oDataSet As New DataSet("DataSet")
        ' Open connection if closed
        If con.State = ConnectionState.Closed Then con.Open()
        ' Execute method
        Using cmd As SqlCommand = New SqlCommand(cmdText)
            If Left(cmdText, 6).ToLower = "select" Then
                cmd.CommandType = CommandType.Text
            Else
                cmd.CommandType = CommandType.StoredProcedure
            End If
            Dim da As SqlDataAdapter
            If Parameters Is Nothing = False Then
                For Each sp As SqlParameter In Parameters
                    cmd.Parameters.Add(sp)
                Next
            End If
            cmd.Connection = con
            da = New SqlDataAdapter(cmd)
            Using da
                ' Because the connection is already open, Fill leaves it open; each result set
                ' becomes one table, and the first is Tables(0).
                da.Fill(oDataSet)
                Return oDataSet
            End Using
        End Using
    End Function

    Public Shared Sub TestConnection()
        Dim cmdText As String
        Dim columnName As String

        ' The table name is inserted as raw text, and "top 1" keeps the read small; the columns
        ' are still returned when the table is empty, so the checks below work on an empty queue.
        cmdText = String.Format("Select top 1 * from {0}", My.Settings.sqlTable)
        Using con As New Data.SqlClient.SqlConnection(My.Settings.sqlConnectionString)
            con.Open()
            Using dsReturn As DataSet = ExcecuteDataSet(con, cmdText)
                columnName = "TextData"
                ' A missing column throws with both the table and the column name, and Main
                ' reports it and stops.
                If Not dsReturn.Tables(0).Columns.Contains(columnName) Then
                    Throw New Exception(String.Format("Table {0} does must contain column [{1}]", My.Settings.sqlTable, columnName))
                End If
                columnName = "RequestParameters"
                If Not dsReturn.Tables(0).Columns.Contains(columnName) Then
                    Throw New Exception(String.Format("Table {0} does must contain column [{1}]", My.Settings.sqlTable, columnName))
                End If
            End Using
            con.Close()
        End Using
    End Sub

End Class
