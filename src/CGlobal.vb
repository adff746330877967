Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Shared helpers of the pages: the node settings from the WGRData database, the log file and
''' the event log.
''' </summary>
Public Class CGlobal

    Structure NodeInfo
        Public NodeID As Integer
        Public NodeDetail As String
        Public NodeConfigDetail As String
        Public MinValue As Double
        Public MaxValue As Double
        Public Precision As Integer
    End Structure

    Private Const SelectNodeSettings As String = "SELECT NodeID, NodeDetail, NodeConfigDetail, MinValue, MaxValue, [Precision] FROM NodeSettings"

    ''' <summary>
    ''' One NodeInfo per row of NodeSettings.
    ''' </summary>
    Public Function GetNodeInfoListFromDB() As NodeInfo()
        Dim NodeList As New List(Of NodeInfo)

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString)
            connection.Open()
            Dim reader As SqlDataReader = New SqlCommand(SelectNodeSettings, connection).ExecuteReader()
            Do While reader.Read
                Dim Node As New NodeInfo
                Node.NodeID = reader("NodeID")
                Node.NodeDetail = reader("NodeDetail").ToString
                Node.NodeConfigDetail = reader("NodeConfigDetail").ToString
                Node.MinValue = reader("MinValue")
                Node.MaxValue = reader("MaxValue")
                Node.Precision = reader("Precision")
                NodeList.Add(Node)
            Loop
        End Using

        Return NodeList.ToArray
    End Function

    ''' <summary>
    ''' The NodeIDs of NodeSettings.
    ''' </summary>
    Public Function GetNodeIDListFromDB() As List(Of Integer)
        Dim NodeIDList As New List(Of Integer)

        For Each Node As NodeInfo In GetNodeInfoListFromDB()
            NodeIDList.Add(Node.NodeID)
        Next

        Return NodeIDList
    End Function

    ''' <summary>
    ''' Appends a dated line to App_Data/[application].log.
    ''' </summary>
    Public Sub Log(ByVal message As String, ByVal application As String, ByVal moduleName As String)
        IO.File.AppendAllText(Web.Hosting.HostingEnvironment.MapPath("~/App_Data/" & application & ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & moduleName & vbTab & message & vbCrLf)
    End Sub

    Public Sub WriteToEventLog(ByVal message As String, ByVal entryType As EventLogEntryType)
        EventLog.WriteEntry("WGRWebApp", message, entryType)
    End Sub

End Class
