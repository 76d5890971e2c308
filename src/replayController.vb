' Holds the run-wide state shared by the worker threads and the console: query ID, completed and
' error counters updated through Interlocked, and the run ID used for database logging. An
' instance creates the worker threads, starts them, and measures wall time between StartController
' and StopController. StartLog opens or continues a run before workers start. StopController
' writes the totals through usp_runlog_stop only when RunID is positive.
Imports System.Threading
Imports System.Data.SqlClient

Public Class replayController

    Public Shared RunID As Integer
    Public Shared QueryID As Integer
    Public Shared ErrorCount As Integer
    Public Shared CompletedQueryCount As Integer
    Public TickCount As Integer

    Private Shared m_NumberofThreads As Integer             ' Number of threads currently running
    Private Shared Threads() As Thread
    Public Shared RunLabel As String = ""

    Public startTime As Date
    Public EndTime As Date

    Shared Function IncrementError() As Integer
        Interlocked.Increment(ErrorCount)
        Return ErrorCount
    End Function

    Public Shared ReadOnly Property NumberOfThreads() As Integer
        Get
            Return m_NumberofThreads
        End Get
    End Property

    Public Shared ReadOnly Property QueryCount() As Integer
        Get
            ' Issued IDs minus errors, e.g. QueryID 120 and ErrorCount 5 give 115.
            Return QueryID - ErrorCount
        End Get
    End Property

    Shared Sub IncrementCompletedQueryCount()
        Interlocked.Increment(CompletedQueryCount)
    End Sub

    'Increment Queue Id and return ID
    Public Shared Function IncrementQueryID() As Integer
        ' Returns the new value, so with QueryID at 0 the first call yields 1; a continued run
        ' resumes from the stored maximum.
        Return Interlocked.Increment(QueryID)
    End Function

    Public Shared Function CountQueries() As Integer
        ' The scalar Object from count(*) is converted to Integer on return.
        Return SqlHelper.ExcecuteScalar(String.Format("select count(*) from {0}", My.Settings.sqlTable))
    End Function

    ' Create Threads
    Private Function CreateWorkerThread() As Thread
        Dim tw As New Worker
        ' Counts each thread as it is built, before it is started; each thread runs mdxWorker on
        ' its own Worker instance.
        m_NumberofThreads += 1
        CreateWorkerThread = New Thread(AddressOf tw.mdxWorker)
    End Function

    Sub CreateWorkers(ByVal n As Integer)
        ' The array is sized from the Threads setting, and Main passes that same value as n.
        ReDim Threads(My.Settings.Threads - 1)
        For i = 0 To n - 1
            Threads(i) = CreateWorkerThread()
        Next
    End Sub

    Sub StartController()
        ' Start all the threads last
        For Each t As Thread In Threads
            t.Start()
        Next
        ' Create Timers
        startTime = Now
        ' Timing starts only after every thread has been started; StopController later subtracts
        ' this stamp.
        TickCount = System.Environment.TickCount
    End Sub

    Sub StopController()
        TickCount = System.Environment.TickCount - TickCount
        EndTime = Now
        ' update run status in query log.
        If RunID > 0 Then
            Dim cmdText As String = ("usp_runlog_stop")
            Dim sqlParams(6) As SqlParameter
            sqlParams(0) = New SqlParameter("RunID", RunID)
            sqlParams(1) = New SqlParameter("EndTime", EndTime)
            ' The logged QueryCount is every issued ID including errors, while the average below
            ' divides by QueryCount, which excludes them.
            sqlParams(2) = New SqlParameter("QueryCount", QueryID)
            sqlParams(3) = New SqlParameter("ErrorCount", ErrorCount)
            sqlParams(4) = New SqlParameter("Threads", My.Settings.Threads)
            sqlParams(5) = New SqlParameter("TotalTimeSecs", TickCount / 1000)
            sqlParams(6) = New SqlParameter("AvgQueryTimeSecs", (TickCount / QueryCount * My.Settings.Threads) / 1000)
            SqlHelper.ExcecuteNonQuery(cmdText, sqlParams)
        End If
    End Sub

    Public Shared Sub StartLog()
        'Create New Run
        RunLabel = My.Settings.RunLabel
        If RunLabel = "" Then RunLabel = Now.ToString
        If My.Settings.RunID > 0 Then
            RunID = My.Settings.RunID
            ' Continuing a run resumes numbering after the highest QueryID already logged for it.
            QueryID = SqlHelper.ExcecuteScalar(String.Format("select max(QueryID) from QueryLog Where RunID={0}", RunID))
        Else
            Dim cmdText As String = ("usp_runlog_start")
            Dim sqlParams(0) As SqlParameter
            sqlParams(0) = New SqlParameter("RunLabel", RunLabel)
            ' usp_runlog_start returns the new run ID as its scalar result.
            RunID = SqlHelper.ExcecuteScalar(cmdText, sqlParams)
        End If
    End Sub

End Class
