' Stand-in for Analysis Services and its ADOMD.NET client, used where the real client cannot load
' (its type initializer calls a Windows DLL under Mono). Only the types and members that mdxReplay
' calls, with the real signatures. There is no cube behind it: a connection resolves its Data
' Source's host name, and a statement's cell set holds one cell for the statement and one for each
' parameter value. Closed connections, empty statements and malformed XMLA are refused with
' AdomdErrorResponseException, as a server would refuse them.
Imports System.Data
Imports System.Data.Common
Imports System.Xml

Namespace Microsoft.AnalysisServices.AdomdClient

    Public Class AdomdException
        Inherits Exception
        Friend Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class AdomdConnectionException
        Inherits AdomdException
        Friend Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class AdomdErrorResponseException
        Inherits AdomdException
        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public NotInheritable Class AdomdConnection
        Private ReadOnly builder As New DbConnectionStringBuilder()
        Private m_State As ConnectionState = ConnectionState.Closed

        Public Sub New(connectionString As String)
            builder.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return m_State
            End Get
        End Property

        Public Sub Open()
            Dim server As String = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")
            Try
                ' An instance name (server\instance) or port (server:port) follows the host.
                Net.Dns.GetHostAddresses(server.Split("\"c, ":"c)(0))
            Catch ex As Exception
                Throw New AdomdConnectionException(String.Format("A connection cannot be made to server '{0}'.", server), ex)
            End Try
            m_State = ConnectionState.Open
        End Sub

        Public Sub Close()
            m_State = ConnectionState.Closed
        End Sub
    End Class

    Public NotInheritable Class AdomdParameter
        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public NotInheritable Class AdomdParameterCollection
        Inherits Collections.ObjectModel.Collection(Of AdomdParameter)
        Public Overloads Function Add(value As AdomdParameter) As AdomdParameter
            MyBase.Add(value)
            Return value
        End Function
    End Class

    Public NotInheritable Class Cell
        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
    End Class

    Public NotInheritable Class CellCollection
        Inherits Collections.ObjectModel.ReadOnlyCollection(Of Cell)
        Friend Sub New(cells As IList(Of Cell))
            MyBase.New(cells)
        End Sub
    End Class

    Public NotInheritable Class CellSet
        Friend Sub New(cells As CellCollection)
            Me.Cells = cells
        End Sub
        Public ReadOnly Property Cells As CellCollection
    End Class

    Public NotInheritable Class AdomdCommand
        Public Sub New(commandText As String, connection As AdomdConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property Connection As AdomdConnection
        Public ReadOnly Property Parameters As New AdomdParameterCollection

        Private Sub Validate()
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New AdomdErrorResponseException("The connection is not open.")
            End If
            If String.IsNullOrWhiteSpace(CommandText) Then
                Throw New AdomdErrorResponseException("The statement is empty.")
            End If
        End Sub

        Public Function ExecuteCellSet() As CellSet
            Validate()
            Dim cells As New List(Of Cell) From {New Cell(CommandText.Trim())}
            For Each p As AdomdParameter In Parameters
                cells.Add(New Cell(p.Value))
            Next
            Return New CellSet(New CellCollection(cells))
        End Function

        ''' <summary>Runs an XMLA command such as ClearCache; the command must be well-formed XML.</summary>
        Public Function ExecuteNonQuery() As Integer
            Validate()
            Try
                Call New XmlDocument().LoadXml(CommandText)
            Catch ex As XmlException
                Throw New AdomdErrorResponseException("The XMLA command is not valid: " & ex.Message)
            End Try
            Return 1
        End Function
    End Class

End Namespace
