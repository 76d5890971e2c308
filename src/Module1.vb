' Runs the replay from the console. It reads switches into My.Settings and caps the query count at
' the number of rows in the SQL queue table. It then checks the SQL table and the MDX server,
' optionally opens a logged run, starts worker threads through a shared replayController, and
' polls until they finish. My.Settings is the shared state, so ParseCommandLine must run before
' anything reads it, and the MDX checks and cache clearing finish before any worker starts. Timing
' lives on the controller instance and counters live on replayController's shared fields; both are
' read back for the progress line and the closing summary.
Imports System
Imports System.Threading
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.IO

Friend Class Module1

    ''' <summary>
    ''' Single controller for the whole run; its start time, end time and tick count are instance
    ''' fields, while the query and error counters are shared.
    ''' </summary>
    Private Shared rc As New replayController

    Public Shared Sub Main()
        Try
            CreateErrorLog()
            Console.WriteLine(String.Format("mdxReplay Tool v{0}", AssemblyVersion))
            Console.WriteLine("Free utility to replay MDX multi-threaded for cache warming or stress testing")
            Console.WriteLine("")
            Console.WriteLine(String.Format("Developed by Fabrikam Tools, {0}", Format(BuildDate, "dd/MM/yy")))
            Console.WriteLine()

            ' Parsing comes first because every later step reads the settings it fills.
            ParseCommandLine()
            Dim i = replayController.CountQueries
            ' Caps the query count at the table size, e.g. with 500 rows a MaxQueryCount of 0 or
            ' 1000 becomes 500, while 200 stays 200.
            If i < My.Settings.MaxQueryCount Or My.Settings.MaxQueryCount < 1 Then
                My.Settings.MaxQueryCount = i
            End If

            Console.WriteLine("Current Settings:")
            Console.WriteLine(String.Format("SQL Connection String: {0}", My.Settings.sqlConnectionString))
            Console.WriteLine(String.Format("SQL MDX Queue Table: {0}", My.Settings.sqlTable))
            Console.WriteLine(String.Format("MDX Server: {0}/{1}/{2}", My.Settings.mdServerName, My.Settings.mdDatabaseName, My.Settings.mdCubeName))
            Console.WriteLine("Number of Threads: {0}", My.Settings.Threads)
            Console.WriteLine("ClearCache: {0}", My.Settings.ClearCache)
            ' A positive RunID makes StartLog continue that run instead of creating a new one.
            If My.Settings.RunID > 0 Then Console.WriteLine("Continuing Run: {0}", My.Settings.RunID)
            Console.WriteLine("")

            ' Test connection to SQL table
            Console.WriteLine("Testing connection to SQL Table with MDX queries...")
            SqlHelper.TestConnection()
            ' MDX Warmup and Set Parameters
            Console.WriteLine(String.Format("testing Connection to MDX Server {0}", My.Settings.mdServerName))
            Dim MdxHelper As New MdxHelper
            MdxHelper.Connect()
            MdxHelper.TestConnection()
            Console.WriteLine("Loading Parameters Table...")
            MdxHelper.LoadDefaults()
            ' The cache is cleared only when ClearCache is exactly 1, and always before any worker
            ' thread is created.
            If My.Settings.ClearCache = 1 Then MdxHelper.ClearCache()
            MdxHelper.DisConnect()

            'Create a Run to hold results
            Console.WriteLine("")
            If My.Settings.LogResults = 1 Then
                ' Without a label, the run is named after the current date and time text.
                If My.Settings.RunLabel = "" Then My.Settings.RunLabel = Now.ToString
                replayController.StartLog()
                Console.WriteLine(String.Format("Logging to Database using RunID={0}", replayController.RunID))
            End If

            ' Start Worker Threads
            Console.WriteLine("Creating Worker Threads ...")
            rc.CreateWorkers(My.Settings.Threads)
            Console.WriteLine("Starting Threads ...")
            rc.StartController()       ' Start the worker threads
            System.Threading.Thread.Sleep(50)

            ' Write out Start Time
            Console.WriteLine("")
            Console.WriteLine("** press (Control-C) to Cancel **")
            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("Start Time : {0}", rc.startTime)

            ' Main Loop for showing progress.
            While Worker.NumberOfThreads >= 1
                ' Polls twice a second until Worker.NumberOfThreads drops below 1, redrawing the
                ' progress line only when ShowProgress is set.
                Thread.Sleep(500)
                If My.Settings.ShowProgress Then ShowProgress()
            End While
            ' One last redraw so the final counts stay on screen after the loop ends.
            If My.Settings.ShowProgress Then ShowProgress()

            ' Shut down controller cleanly
            rc.StopController()
            ' Write out End Time
            Console.WriteLine()
            ' StopController has to run before this line, because it turns TickCount into elapsed
            ' milliseconds and sets EndTime.
            Console.WriteLine("End Time   : {0}", rc.EndTime)
            Console.WriteLine(String.Format("Total Time : {0} Secs", rc.TickCount / 1000))
            ' Wall time multiplied by the thread count and divided by the successful queries, e.g.
            ' 60000 ms, 120 queries and 4 threads give 60000/120*4/1000 = 2.00 secs.
            Console.WriteLine("Avg Time   : {0} Secs per Query", _
                      Format((rc.TickCount / replayController.QueryCount * My.Settings.Threads) / 1000, "0.00"))

        Catch ex As Exception
            ' Any failure in the sequence, such as a missing column found by
            ' SqlHelper.TestConnection, ends the run with the full exception text.
            Console.WriteLine("Error: " & ex.ToString)
        Finally
            ' Under a debugger, waits for a key so the console output stays visible.
            If System.Diagnostics.Debugger.IsAttached Then
                Console.ReadKey()
            End If
        End Try
    End Sub

    Public Sub MyWorker(ByVal sender As Object, ByVal e As DoWorkEventArgs)

    End Sub

    ''' <summary>
    ''' Switches are matched lowercased, and each value-taking switch reads the next argument as its
    ''' value; that value then gets its own turn through Select Case and is ignored unless it
    ''' matches a switch.
    ''' </summary>
    Public Shared Sub ParseCommandLine()
        ' Parse Command Line
        Dim CommandLineArgs() As String = System.Environment.GetCommandLineArgs
        Dim s As String
        ' Index 0 holds the executable path, which matches no case.
        For iLoop = 0 To UBound(CommandLineArgs)
            s = LCase(CommandLineArgs(iLoop))
            Select Case s
                Case "-t"
                    My.Settings.Threads = LCase(CommandLineArgs(iLoop + 1))
                Case "-"
                    Continue For
                Case "-s", "-servername"
                    My.Settings.mdServerName = CommandLineArgs(iLoop + 1)
                Case "-d", "-database"
                    My.Settings.mdDatabaseName = CommandLineArgs(iLoop + 1)
                Case "-c", "-cubename"
                    My.Settings.mdCubeName = CommandLineArgs(iLoop + 1)
                Case "-p", "-showprogress"
                    ' Flag switches take no value, so in "-p 1" the "1" is simply skipped as an
                    ' unmatched token.
                    My.Settings.ShowProgress = True
                Case "-x", "-clearcache"
                    My.Settings.ClearCache = 1
                Case "-h", "-help", "-?"
                    ' End stops the process right after the help text, so no connection is
                    ' attempted.
                    ShowHelp()
                    End
                Case "-rl", "-l", "-log", "-logresults"
                    My.Settings.LogResults = 1
                Case "-runlabel", "-label"
                    My.Settings.RunLabel = CommandLineArgs(iLoop + 1)
            End Select
        Next
    End Sub

    Public Shared Sub ShowHelp()
        Console.WriteLine("Usage: mdxReplay.exe -t [Threads] -s [SSAS Server] -d [SSAS Database] -c [Cube] ")
        Console.WriteLine()
        Console.WriteLine("Miscelaneous Flags:")
        Console.WriteLine("-p [0,1] Show Progress")
        Console.WriteLine("-l [0,1] Log to Database")
        Console.WriteLine("-rl [Run Label for Logging]")
    End Sub

    ''' <summary>
    ''' Returns the version of this assembly
    ''' </summary>
    Public Shared ReadOnly Property AssemblyVersion() As String
        Get
            Dim v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Return v.ToString
        End Get
    End Property


    'http://stackoverflow.com/questions/64916/can-you-make-an-application-know-its-own-build-date-time-in-net
    Public Shared Function BuildDate() As DateTime
        Dim filePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim assemblyFile As New FileInfo(filePath)
        ' Uses the creation time of the executable file on this disk as the build date.
        BuildDate = assemblyFile.CreationTime
    End Function

    Public Shared Sub ShowProgress()
        Dim iTop = Console.CursorTop
        ' Moving to column 0 of the current row makes each call overwrite the same line instead of
        ' scrolling.
        Console.SetCursorPosition(0, iTop)
        Console.Write(String.Format("Progress   : {0} Threads. Query Progress {1}/{2}. Errors {3} ", replayController.NumberOfThreads, replayController.CompletedQueryCount, My.Settings.MaxQueryCount, replayController.ErrorCount))
        Thread.Sleep(50)
    End Sub

    Friend Shared Sub CreateErrorLog()
        ' Output from My.Application.Log goes to the executable's folder. My.Application is one
        ' instance per thread, so each worker thread calls this too.
        My.Application.Log.DefaultFileLogWriter.Location = Logging.LogFileLocation.Custom
        My.Application.Log.DefaultFileLogWriter.CustomLocation = AppDomain.CurrentDomain.BaseDirectory()
    End Sub

End Class
