Imports Microsoft.AnalysisServices.AdomdClient

''' <summary>MdxHelper against the ADOMD.NET stand-in, whose cell set holds the statement and each parameter value.</summary>
Public Class MdxHelperTests

    Private Const Statement As String = "SELECT FROM [Adventure Works] WHERE (STRTOMEMBER(@Year), STRTOMEMBER(@Country))"
    Private Const TwoParameters As String = "<Parameters xmlns=""urn:schemas-microsoft-com:xml-analysis""><Parameter><Name>Year</Name><Value xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:type=""xsd:string"">[Date].[Calendar Year].&amp;[2007]</Value></Parameter><Parameter><Name>Country</Name><Value>[Customer].[Country].&amp;[France]</Value></Parameter></Parameters>"

    <Fact>
    Public Sub ParametersAreParsedAndSentAndHashed()
        Dim mdx As New MdxHelper
        mdx.Connect()
        Dim hash As String = "", cellCount As Integer
        mdx.ExecuteMDXwithChecksum(Statement, TwoParameters, hash, cellCount)
        Assert.Equal(3, cellCount)
        Dim sameHash As String = "", otherHash As String = ""
        mdx.ExecuteMDXwithChecksum(Statement, TwoParameters, sameHash, cellCount)
        mdx.ExecuteMDXwithChecksum(Statement, TwoParameters.Replace("France", "Germany"), otherHash, cellCount)
        Assert.Equal(hash, sameHash)
        Assert.NotEqual(hash, otherHash)
        mdx.ExecuteMDXwithChecksum(Statement, "", hash, cellCount)
        Assert.Equal(1, cellCount)
        mdx.DisConnect()
    End Sub

    <Fact>
    Public Sub RefusedStatementsRaiseAndAreKeptForTheErrorLog()
        Dim mdx As New MdxHelper
        mdx.Connect()
        Assert.Throws(Of AdomdErrorResponseException)(Sub() mdx.ExecuteMDX("  ", TwoParameters))
        Assert.Equal(TwoParameters, MdxHelper.errLastParameters)
        mdx.DisConnect()
        Assert.Throws(Of AdomdErrorResponseException)(Sub() mdx.ExecuteMDX(Statement, ""))
        Assert.Equal(Statement, MdxHelper.errLastMdxQuery)
    End Sub

End Class
