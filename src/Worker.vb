' Replays stored queries on several threads, with each thread running mdxWorker on its own Worker.
' A thread takes the next query ID from the shared replayController counter under objMyLock. It
' then reads that query's text and parameters through getNextQuery, runs them on its own MdxHelper
' (optionally with a hash and cell count) and times the call. Successes and errors are counted on
' replayController and, when LogResults is set, written through usp_runlog_query. NumberOfThreads
' counts running workers under the same lock.
Imports System.Data.SqlClient
Imports System.Threading

Public Class Worker

    ''' <summary>
    ''' Shared by all Worker instances; it guards the thread count, the taking of query IDs and the
    ''' log file writes.
    ''' </summary>
    Public Shared objMyLock As New Object
    Public Shared NumberOfThreads As Integer
    Private traceTable As String = My.Settings.sqlTable
    ''' <summary>
    ''' Each Worker has its own MdxHelper, which mdxWorker connects before the loop and disconnects
    ''' after it.
    ''' </summary>
    Private mdx As New MdxHelper

    Public Sub New()
    End Sub

    Public Sub mdxWorker()
        Dim QueryID As Integer
        Dim con As New SqlConnection(My.Settings.sqlConnectionString)
        Dim TextData As String = ""
        Dim RequestParameters As String = ""
        Dim Duration As Integer = 0
        Dim StartTick As Integer
        ' Read once, so every query this thread runs is logged under the run that was current when
        ' it started.
        Dim RunID As Integer = replayController.RunID
        ' Any nonzero setting turns hashing on.
        Dim CalculateHash As Boolean = (My.Settings.CalculateHash <> 0)
        Dim Hash As String = ""
        Dim CellCount As Integer = 0

        SyncLock (objMyLock)
            NumberOfThreads += 1
        End SyncLock

        Module1.CreateErrorLog()
        mdx.Connect()
        Dim ContinueLooping As Boolean = True

        ' ContinueLooping is never set False, so only the bound on the shared query counter ends
        ' the loop. It is checked under the lock with the increment, so no ID past it is taken.
        Do While ContinueLooping
            SyncLock (objMyLock)
                ' With MaxQueryCount 100, a thread exits once the shared counter is above 99.
                If replayController.QueryID > My.Settings.MaxQueryCount - 1 Then Exit Do
                QueryID = replayController.IncrementQueryID
            End SyncLock
            ' Reset for each query, so a failed query is logged with empty values and not the
            ' previous query's.
            Hash = ""
            CellCount = 0
            Try
                StartTick = Environment.TickCount()
                ' A QueryID with no row gives empty text and parameters, which are still passed to
                ' the executor.
                getNextQuery(con, QueryID, TextData, RequestParameters)
                If CalculateHash Then
                    mdx.ExecuteMDXwithChecksum(TextData, RequestParameters, Hash, CellCount)
                Else
                    mdx.ExecuteMDX(TextData, RequestParameters)
                End If
                Duration = Environment.TickCount - StartTick
                If My.Settings.LogResults Then
                    ' Len of Nothing is 0, so a Nothing hash becomes an empty string before it is
                    ' used as a parameter.
                    If Len(Hash) = 0 Then
                        Hash = ""
                    End If
                    ' Duration uses VB's / operator, which returns a Double, so 1500 ticks is
                    ' logged as 1.5 seconds.
                    SqlHelper.ExcecuteNonQuery("usp_runlog_query",
                        New SqlParameter("RunID", RunID),
                        New SqlParameter("QueryID", QueryID),
                        New SqlParameter("Duration", Duration / 1000),
                        New SqlParameter("Hash", Hash),
                        New SqlParameter("CellCount", CellCount))
                End If
                replayController.IncrementCompletedQueryCount()

            Catch ex As Exception
                ' The time spent up to the failure.
                Duration = Environment.TickCount() - StartTick
                replayController.IncrementError()
                ' Each thread has a log writer of its own on the same file, so one writes at a
                ' time and closes the file again.
                SyncLock (objMyLock)
                    My.Application.Log.DefaultFileLogWriter.WriteLine(String.Format("Error in Query {0}", QueryID))
                    ' These are class-level fields on MdxHelper, so the check is made inside the
                    ' lock.
                    If Not IsNothing(MdxHelper.errLastMdxQuery) Then
                        My.Application.Log.DefaultFileLogWriter.Write(MdxHelper.errLastMdxQuery)
                    End If
                    If Not IsNothing(MdxHelper.errLastParameters) Then
                        My.Application.Log.DefaultFileLogWriter.Write(MdxHelper.errLastParameters)
                    End If
                    My.Application.Log.DefaultFileLogWriter.Write(ex.ToString())
                    My.Application.Log.DefaultFileLogWriter.Close()
                End SyncLock
                If My.Settings.LogResults Then
                    SqlHelper.ExcecuteNonQuery("usp_runlog_query",
                        New SqlParameter("RunID", RunID),
                        New SqlParameter("QueryID", QueryID),
                        New SqlParameter("Duration", Duration / 1000),
                        New SqlParameter("ErrorMessage", ex.ToString),
                        New SqlParameter("Hash", Hash),
                        New SqlParameter("CellCount", CellCount))
                End If
            End Try
        Loop
        ' Reached only when the loop exits at the query bound.
        SyncLock (objMyLock)
            NumberOfThreads -= 1
        End SyncLock

        con.Close()
        con.Dispose()
        mdx.DisConnect()
    End Sub

    Public Sub getNextQuery(con As SqlClient.SqlConnection, QueryID As Integer, ByRef TextData As String, ByRef RequestParameters As String)
        ' The table name is put in brackets, and QueryID, an Integer, is formatted straight into
        ' the SQL text.
        Dim SqlString As String = String.Format("Select TextData, RequestParameters FROM [{0}] WHERE QueryID={1}", traceTable, QueryID)
        ' Only the first row of the first table is read.
        Using ds As Data.DataTable = SqlHelper.ExcecuteDataSet(con, SqlString, Nothing).Tables(0)
            If ds.Rows.Count = 0 Then
                TextData = ""
                RequestParameters = ""
            Else
                TextData = ds.Rows(0).Item(0).ToString
                RequestParameters = ds.Rows(0).Item(1).ToString
            End If
        End Using
    End Sub

End Class
