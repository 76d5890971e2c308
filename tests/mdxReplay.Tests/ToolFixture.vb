''' <summary>
''' Starts the SQL Server stand-in on a loopback port with the schema, the example queue and the
''' tests' queues, and runs mdxReplay.exe under Mono as a user does, from a folder of its own with
''' its .config pointed at the stand-in.
''' </summary>
Public Class ToolFixture
    Implements IDisposable

    Public Const ConnectionString As String = "Data Source=127.0.0.1,14331;Initial Catalog=AW_mdx_replay;User ID=mdxreplay;Password=mdxreplay"
    Private ReadOnly baseDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly server As Process

    Public Sub New()
        Dim db As String = Path.Combine(Path.GetTempPath(), "mdxReplay.Tests.db")
        server = Process.Start(New ProcessStartInfo("mono", "SqlServer.exe 14331 " & db & " mdxReplay.sql queue.sql queues.sql") With {
            .WorkingDirectory = baseDir, .UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine() ' the stand-in says it is listening
    End Sub

    ''' <summary>Runs the tool with its arguments and settings (name=value); returns its output and folder.</summary>
    Public Function RunTool(args As String, ParamArray settings() As String) As Tuple(Of String, String)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "mdxReplay.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f As String In {"mdxReplay.exe", "Microsoft.AnalysisServices.AdomdClient.dll"}
            File.Copy(Path.Combine(baseDir, f), Path.Combine(dir, f))
        Next
        Dim config As XDocument = XDocument.Load(Path.Combine(baseDir, "mdxReplay.exe.config"))
        For Each setting As String In settings.Concat({"sqlConnectionString=" & ConnectionString})
            Dim nameValue As String() = setting.Split({"="c}, 2)
            config.Descendants("setting").First(Function(e) e.Attribute("name").Value = nameValue(0)).Element("value").Value = nameValue(1)
        Next
        config.Save(Path.Combine(dir, "mdxReplay.exe.config"))
        Dim tool As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(dir, "mdxReplay.exe") & " " & args) With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = tool.StandardOutput.ReadToEnd()
        tool.WaitForExit()
        Return Tuple.Create(output, dir)
    End Function

    Public Function Query(sql As String) As DataRow()
        Using con As New SqlConnection(ConnectionString), adapter As New SqlDataAdapter(sql, con)
            Dim table As New DataTable
            adapter.Fill(table)
            Return table.Rows.Cast(Of DataRow).ToArray()
        End Using
    End Function

    Public Function RunIDOf(output As String) As Integer
        Return CInt(Regex.Match(output, "RunID=(\d+)").Groups(1).Value)
    End Function

    Public Function QueryLog(runID As Integer) As DataRow()
        Return Query("select RunID, QueryID, ErrorMessage, Hash, CellCount from QueryLog").Where(Function(r) CInt(r("RunID")) = runID).OrderBy(Function(r) CInt(r("QueryID"))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

End Class
