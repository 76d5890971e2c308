''' <summary>The tool's jobs, each run as a user runs it, against the stand-ins.</summary>
Public Class ReplayTests
    Implements IClassFixture(Of ToolFixture)

    Private ReadOnly tool As ToolFixture

    Public Sub New(fixture As ToolFixture)
        tool = fixture
    End Sub

    <Fact>
    Public Sub HelpPrintsUsageAndEnds()
        Dim output As String = tool.RunTool("-h").Item1
        Assert.Contains("Usage: mdxReplay.exe -t [Threads]", output)
        Assert.DoesNotContain("Current Settings", output)
    End Sub

    <Fact>
    Public Sub LoggedReplayRunsEveryQueryAndLogsTheRun()
        Dim output As String = tool.RunTool("-t 3 -s localhost -d AdventureWorksDW -c Cube -x -l -label Nightly", "ClearCache=0").Item1
        Assert.Contains("Number of Threads: 3", output)
        Assert.Contains("MDX Server: localhost/AdventureWorksDW/Cube", output)
        Assert.Contains("ClearCache: 1", output)
        Assert.Contains("Query Progress 6/6. Errors 0", output)
        Assert.Contains("End Time", output)
        Dim runID As Integer = tool.RunIDOf(output)
        Assert.Equal({1, 2, 3, 4, 5, 6}, tool.QueryLog(runID).Select(Function(r) CInt(r("QueryID"))))
        Dim run As DataRow = tool.Query("select RunID, RunLabel, QueryCount, ErrorCount, Threads, AvgQueryTimeSecs from RunLog").Single(Function(r) CInt(r("RunID")) = runID)
        Assert.Equal("Nightly", run("RunLabel"))
        Assert.Equal(6, CInt(run("QueryCount")))
        Assert.Equal(3, CInt(run("Threads")))
        ' The logged average is the one printed.
        Assert.Contains(String.Format("Avg Time   : {0} Secs per Query", Format(CDbl(run("AvgQueryTimeSecs")), "0.00")), output)
    End Sub

    <Fact>
    Public Sub ContinuedRunFollowsTheHighestLoggedQuery()
        Dim runID As Integer = tool.RunIDOf(tool.RunTool("-t 1 -l", "MaxQueryCount=2").Item1)
        Dim output As String = tool.RunTool("-t 2 -l", "RunID=" & runID, "MaxQueryCount=0").Item1
        Assert.Contains("Continuing Run: " & runID, output)
        Assert.Equal({1, 2, 3, 4, 5, 6}, tool.QueryLog(runID).Select(Function(r) CInt(r("QueryID"))))
    End Sub

    <Fact>
    Public Sub MaxQueryCountBelowTheRowCountReplaysThatMany()
        Dim output As String = tool.RunTool("-t 1 -l", "MaxQueryCount=4").Item1
        Assert.Contains("Query Progress 4/4", output)
        Assert.Equal(4, tool.QueryLog(tool.RunIDOf(output)).Length)
        ' Many threads reach the bound together; none takes an ID past it.
        output = tool.RunTool("-t 64 -l", "MaxQueryCount=1").Item1
        Assert.Contains("Query Progress 1/1", output)
        Assert.Equal({1}, tool.QueryLog(tool.RunIDOf(output)).Select(Function(r) CInt(r("QueryID"))))
    End Sub

    <Fact>
    Public Sub FailedChecksStopTheRunBeforeAnyThread()
        Dim noParameters As String = tool.RunTool("-t 2", "sqlTable=NoParams").Item1
        Assert.Contains("Table NoParams does must contain column [RequestParameters]", noParameters)
        Dim unknownServer As String = tool.RunTool("-t 2 -s nosuchserver.invalid").Item1
        Assert.Contains("A connection cannot be made to server 'nosuchserver.invalid'", unknownServer)
        For Each output As String In {noParameters, unknownServer}
            Assert.DoesNotContain("Creating Worker Threads", output)
        Next
    End Sub

    <Fact>
    Public Sub ReplacedParametersTakeTheLoadedDefaultsAndAreHashed()
        Dim output As String = tool.RunTool("-t 1 -l", "sqlTable=ParamQueue", "CalculateHash=1", "ReplaceParams=1").Item1
        Assert.Contains("Loading Parameters Table...", output)
        Dim log As DataRow() = tool.QueryLog(tool.RunIDOf(output))
        ' Both rows ask for the statement and one parameter; the first row's 2005 became the table's 2008.
        Assert.Equal(2, CInt(log(0)("CellCount")))
        Assert.Equal(32, log(0)("Hash").ToString.Length)
        Assert.Equal(log(1)("Hash"), log(0)("Hash"))
    End Sub

    <Fact>
    Public Sub FailedQueryIsCountedLoggedAndWrittenToTheErrorLog()
        Dim result As Tuple(Of String, String) = tool.RunTool("-t 2 -l", "sqlTable=FailQueue")
        Assert.Contains("Query Progress 1/4. Errors 3", result.Item1)
        Dim log As DataRow() = tool.QueryLog(tool.RunIDOf(result.Item1))
        Assert.Contains("The statement is empty", log(1)("ErrorMessage").ToString)
        Assert.True(IsDBNull(log(0)("ErrorMessage")))
        Dim errorLog As String = File.ReadAllText(Path.Combine(result.Item2, "mdxReplay.log"))
        Assert.Contains("Error in Query 2", errorLog)
        Assert.Contains("Error in Query 4", errorLog)
        Assert.Contains("AdomdErrorResponseException", errorLog)
    End Sub

End Class
