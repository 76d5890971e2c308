Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.AnalysisServices.AdomdClient

''' <summary>
''' One Analysis Services connection. Main uses one instance for set-up and each Worker has its
''' own. The parameters table and the last statement sent are shared by all instances.
''' </summary>
Public Class MdxHelper

    ' The statement and RequestParameters last handed to the server, for the error log.
    Public Shared errLastMdxQuery As String
    Public Shared errLastParameters As String

    ' Name and Value of each row of the parameters table, read by LoadDefaults.
    Private Shared defaultParams As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly xmlaNamespace As XNamespace = "urn:schemas-microsoft-com:xml-analysis"

    Private con As AdomdConnection

    Public Sub Connect()
        con = New AdomdConnection(String.Format("Data Source={0};Catalog={1}", My.Settings.mdServerName, My.Settings.mdDatabaseName))
        con.Open()
    End Sub

    Public Sub DisConnect()
        If con IsNot Nothing Then con.Close()
    End Sub

    ''' <summary>
    ''' Queries the cube, so a wrong server or cube stops the run before any thread starts.
    ''' </summary>
    Public Sub TestConnection()
        ExecuteMDX(String.Format("SELECT FROM [{0}]", My.Settings.mdCubeName), "")
    End Sub

    Public Sub LoadDefaults()
        defaultParams.Clear()
        For Each row As DataRow In SqlHelper.ExecuteDataTable("select Name, Value from Parameters").Rows
            defaultParams(row("Name").ToString) = row("Value").ToString
        Next
    End Sub

    Public Sub ClearCache()
        Dim engine As XNamespace = "http://schemas.microsoft.com/analysisservices/2003/engine"
        Dim xmla As New XElement(engine + "ClearCache", New XElement(engine + "Object", New XElement(engine + "DatabaseID", My.Settings.mdDatabaseName)))
        Call New AdomdCommand(xmla.ToString, con).ExecuteNonQuery()
    End Sub

    Public Sub ExecuteMDX(ByVal TextData As String, ByVal RequestParameters As String)
        ReadCellSet(TextData, RequestParameters)
    End Sub

    ''' <summary>
    ''' Executes as ExecuteMDX and hands back the number of cells and an MD5 hash of their values.
    ''' </summary>
    Public Sub ExecuteMDXwithChecksum(ByVal TextData As String, ByVal RequestParameters As String, ByRef Hash As String, ByRef CellCount As Integer)
        Dim values As New StringBuilder
        CellCount = ReadCellSet(TextData, RequestParameters, values)
        Using md5 As MD5 = MD5.Create()
            Hash = BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(values.ToString))).Replace("-", "")
        End Using
    End Sub

    ''' <summary>
    ''' Sends the statement with the trace's parameters and reads every cell, as a client does.
    ''' Returns the number of cells; their values are appended to values when it is given.
    ''' </summary>
    Private Function ReadCellSet(ByVal TextData As String, ByVal RequestParameters As String, Optional values As StringBuilder = Nothing) As Integer
        errLastMdxQuery = TextData
        errLastParameters = RequestParameters
        Dim cmd As New AdomdCommand(TextData, con)
        For Each p As AdomdParameter In ParseParameters(RequestParameters)
            cmd.Parameters.Add(p)
        Next
        Dim cells As CellCollection = cmd.ExecuteCellSet().Cells
        For Each c As Cell In cells
            Dim v As Object = c.Value
            If values IsNot Nothing Then values.Append(v).Append(vbTab)
        Next
        Return cells.Count
    End Function

    ''' <summary>
    ''' Reads the trace's RequestParameters XML, empty for none. With ReplaceParams=1 a parameter
    ''' named in the parameters table takes the table's value.
    ''' </summary>
    Private Shared Function ParseParameters(ByVal RequestParameters As String) As List(Of AdomdParameter)
        Dim list As New List(Of AdomdParameter)
        If String.IsNullOrWhiteSpace(RequestParameters) Then Return list
        For Each p As XElement In XDocument.Parse(RequestParameters).Root.Elements(xmlaNamespace + "Parameter")
            Dim name As String = p.Element(xmlaNamespace + "Name").Value
            Dim value As String = p.Element(xmlaNamespace + "Value").Value
            If My.Settings.ReplaceParams = 1 AndAlso defaultParams.ContainsKey(name) Then value = defaultParams(name)
            list.Add(New AdomdParameter(name, value))
        Next
        Return list
    End Function

End Class
