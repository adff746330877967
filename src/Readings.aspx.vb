' Shows node readings in a grid, colouring each row and rewriting its status and reading labels,
' and sets an alarm button from the ExcursionDetect table. Page_Load first loads the node list and
' counts how many distinct non-zero readings each node had over the past two days.
' GridView1_RowCreated reads both of these page fields for every data row, so they must be filled
' before the grid builds its rows. A row's status comes from its own flags, plus a "Verify" state
' for nodes whose config enables it and whose reading has not varied. The export button renders
' the whole unpaged grid as an Excel download.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.WebControls.GridView
Imports System.Web.SessionState


Partial Public Class Readings
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Page fields live for one request. NodeList and ServerNodeDetails are filled in Page_Load,
    ''' and EnableVerify is overwritten for each grid row.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim myLabel As New Label
    Dim EnableVerify As Boolean = False
    ''' <summary>
    ''' Maps a node ID to 1 when the two-day query returned one reading group for it, or 2 when it
    ''' returned two. Nodes with no non-zero readings are absent.
    ''' </summary>
    Dim ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    Dim NodeList() As CGlobal.NodeInfo

    Private Const ModuleName As String = "Readings.aspx.vb"

    Structure NodeDetails
        Public NodeID As Integer
        Public DataCount As Integer
        Public Reading As Decimal
    End Structure


    ''' <summary>
    ''' The order matters: row formatting looks nodes up in NodeList and ServerNodeDetails. If
    ''' loading the node list throws, NodeList stays Nothing, and the lookup helpers then log and
    ''' fall back to 0 or False for every row.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Get Node Info
        globalObject.Log("Enter Page_Load()", "WGRWebApp", "Default.aspx.vb")

        Try

            NodeList = globalObject.GetNodeInfoListFromDB()

            GetDuplicateData()

            UpdateAlarmStatus()

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try

    End Sub

    ''' <summary>
    ''' Paints Button1 red when the first column of the first ExcurionDetect row equals "TRUE", and
    ''' lime for any other value.
    ''' </summary>
    Private Sub UpdateAlarmStatus()

        Dim connectionString As String
        Dim strSQL As String

        connectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        strSQL = "SELECT TOP 1 Sitename from SiteSettings"

        Try

            strSQL = "SELECT * FROM ExcursionDetect"

            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Dim command As New SqlCommand(strSQL, connection)

                ' ExecuteScalar returns only the first column of the first row, so only one row of
                ' ExcursionDetect decides the colour.
                If command.ExecuteScalar = "TRUE" Then
                    Button1.BackColor = Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                Else
                    Button1.BackColor = Drawing.Color.Lime
                    Button1.Text = "Alarm Status"
                End If

                connection.Close()

            End Using

        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "WGRWebApp", "Masterpage.master.vb")
        End Try

    End Sub


    ''' <summary>
    ''' The status checks run in priority order: ERROR, Verify, below lower limit, above upper
    ''' limit, no timestamp (Inactive), otherwise white. The label is only rewritten while it still
    ''' reads "OK", so any other bound text is kept and only the row colour changes.
    ''' </summary>
    Protected Sub GridView1_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles GridView1.RowCreated
        Dim NodeDelta As Object
        Dim Precision As Integer
        Dim NodeDetail As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            If DataBinder.Eval(e.Row.DataItem, "Errors") Is Nothing Then ' no data skip the node 
                Exit Sub
            End If
            ' EnableVerify is a page field, reset here for each row before the Verify branch uses
            ' it.
            EnableVerify = IsVerifyEnabled(DataBinder.Eval(e.Row.DataItem, "NodeID"))

            If DataBinder.Eval(e.Row.DataItem, "Errors").ToString = "ERROR" Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing AndAlso myLabel.Text = "OK" Then
                    myLabel.Text = "Error"
                End If
                e.Row.BackColor = Drawing.Color.LightPink
            ElseIf EnableVerify And IsDuplicate(DataBinder.Eval(e.Row.DataItem, "NodeID")) Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing AndAlso myLabel.Text = "OK" Then
                    myLabel.Text = "Verify"
                End If
                e.Row.BackColor = Drawing.Color.LightYellow
            ElseIf DataBinder.Eval(e.Row.DataItem, "Below_LCL").ToString = "TRUE" Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing AndAlso myLabel.Text = "OK" Then
                    myLabel.Text = "Lower Ctl Limit"
                End If
                e.Row.BackColor = Drawing.Color.PeachPuff
            ElseIf DataBinder.Eval(e.Row.DataItem, "Above_UCL").ToString = "TRUE" Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing AndAlso myLabel.Text = "OK" Then
                    myLabel.Text = "Upper Ctl Limit"
                End If
                e.Row.BackColor = Drawing.Color.PeachPuff
            ElseIf DataBinder.Eval(e.Row.DataItem, "TimeStamp").ToString = "" Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing AndAlso myLabel.Text = "OK" Then
                    myLabel.Text = "Inactive"
                End If
                e.Row.BackColor = Drawing.Color.LightGray
            Else
                e.Row.BackColor = Drawing.Color.White
            End If

            ' now format the data value based on as per the nodesettings  , to add decimal places based on the delta 
            If DataBinder.Eval(e.Row.DataItem, "Reading") Is DBNull.Value Then
                Exit Sub
            End If
            Precision = 0
            ' Precision is preset to 0. An unknown node leaves it at 0, so the reading is
            ' formatted with no decimals and NodeDetail stays empty.
            NodeDelta = GetNodeIDDelta(DataBinder.Eval(e.Row.DataItem, "NodeID"), Precision, NodeDetail)  'Delta of the requested nodes  

            ' The three BINARY detail types show any reading above 0 as the true word, and 0 or
            ' below as the false word, whatever the precision.
            If NodeDetail = "BINARY-T/F" Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "TRUE"
                    Else
                        myLabel.Text = "FALSE"
                    End If
                End If
            ElseIf NodeDetail = "BINARY-O/O" Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "ON"
                    Else
                        myLabel.Text = "OFF"
                    End If
                End If
            ElseIf NodeDetail = "BINARY-A/I" Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "ACTIVE"
                    Else
                        myLabel.Text = "INACTIVE"
                    End If
                End If
            ElseIf Precision <> -1 Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), Precision)
                End If
            ElseIf NodeDelta > 999 Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = CInt(DataBinder.Eval(e.Row.DataItem, "Reading"))
                End If
            ElseIf NodeDelta > 99 Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 1)
                End If

            ElseIf NodeDelta > 9 Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 2)
                End If
            Else
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 3)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns Max minus Min, converted to an integer, for the first node in NodeList with this ID,
    ''' and fills Precision and NodeDetail from that node. When no node matches or an error is
    ''' caught, it returns 0 and leaves both ByRef values unchanged.
    ''' </summary>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        Dim i As Integer

        Try
            i = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    Precision = NodeList(i).Precision
                    NodeDetail = NodeList(i).NodeDetail
                    Return Convert.ToInt32(NodeList(i).MaxValue - NodeList(i).MinValue)
                End If
            Next

        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' True only when some NodeList entry with this ID has "EnableVerify=True" in its config
    ''' detail. The match is a case-sensitive substring test. Because And does not short-circuit, a
    ''' Nothing config detail still reaches Contains, and the exception is caught, so the method
    ''' returns False.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean

        Dim i As Integer

        Try
            i = 0

            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    If Not NodeList(i).NodeConfigDetail = "" And NodeList(i).NodeConfigDetail.Contains("EnableVerify=True") Then
                        Return True
                    End If
                End If
            Next

        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" & ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Returns True when the node's two-day count is 1, meaning one distinct non-zero reading. It
    ''' returns False when the count is 2, when the node is absent, or when ServerNodeDetails is
    ''' empty and the loop does not run. Every pass tests the same key, so the first pass decides
    ''' the result.
    ''' </summary>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean

        Dim i As Integer

        For i = 0 To Me.ServerNodeDetails.Count - 1
            If Not ServerNodeDetails.ContainsKey(NodeID) Then
                Return False
            Else
                If ServerNodeDetails.Item(NodeID) < 2 Then

                    Return True
                End If
            End If


        Next

        Return False

    End Function

    Private Function GetDuplicateData() As Boolean
        Dim EndTime As Date
        Dim FromTime As Date = Now.AddDays(-2)
        EndTime = Now

        Try
            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeIDListFromDB()
            Dim connectionString As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
            Dim strSQL As New System.Text.StringBuilder

            Dim index As Integer = 0

            Dim command As SqlClient.SqlCommand
            Using oConn As New SqlConnection(connectionString)


                For index = 0 To NodeIDList.Count - 1
                    strSQL.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading  from dbo.Readings_EngValue where  timestamp between @FromTime and @EndTime and nodeID=@NodeID" & index & " and Reading<>'0.0' group by Nodeid,Reading ")
                    If index < NodeIDList.Count - 1 Then
                        strSQL.Append(" union all ")
                    End If
                Next


                oConn.Open()
                command = New SqlCommand(strSQL.ToString, oConn)
                command.Parameters.AddWithValue("@FromTime", FromTime)
                command.Parameters.AddWithValue("@EndTime", EndTime)
                For index = 0 To NodeIDList.Count - 1
                    command.Parameters.AddWithValue("@NodeID" & index, NodeIDList(index))
                Next
                Dim oDataReader As SqlDataReader
                oDataReader = command.ExecuteReader()
                ' Column 1 is the node ID. The first row for a node records 1 and a second row
                ' raises it to 2, so a value of 2 means the node has at least two different
                ' readings.
                Do While oDataReader.Read
                    If ServerNodeDetails.ContainsKey(oDataReader(1)) Then
                        ServerNodeDetails.Item(oDataReader(1)) = 2
                    Else
                        ServerNodeDetails.Add(oDataReader(1), 1)
                    End If
                Loop
                oConn.Close()
            End Using

        Catch ex As Exception
            globalObject.Log("GetDuplicateData() Error;" & ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try

    End Function

    Protected Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "WGRWebApp", "Default.aspx.vb")

    End Sub

    ''' <summary>
    ''' Turns paging off and rebinds so every row is rendered, not just the current page. The
    ''' rendered HTML is then sent with an Excel content type as an attachment.
    ''' </summary>
    Protected Sub Export_Button_Click(sender As Object, e As EventArgs) Handles Export_Button.Click

        globalObject.Log("Enter Export_Button_Click()", "WGRWebApp", ModuleName)

        Try
            GridView1.AllowPaging = False
            GridView1.DataBind()
            Response.Clear()
            Response.AddHeader("content-disposition", "attachment;filename=FileName.xls")
            Response.Charset = ""
            Response.ContentType = "application/vnd.xls"
            Dim stringWrite As New IO.StringWriter()

            Dim htmlWrite As New HtmlTextWriter(stringWrite)

            GridView1.RenderControl(htmlWrite)

            Response.Write(stringWrite.ToString())

            ' Ends the response so no other page markup follows the grid HTML in the file. Its
            ' ThreadAbortException passes the Catch below, so it is not logged as an error.
            Response.End()

            globalObject.Log("exit Export_Button_Click()", "WGRWebApp", ModuleName)

        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException

            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
        End Try


        ' This line runs only when the Catch has handled an error, because a successful export
        ' stops at Response.End.
        globalObject.Log("Exit Export_Button_Click()", "WGRWebApp", ModuleName)


    End Sub

    ''' <summary>
    ''' This empty override lets RenderControl render the grid outside the page's server form.
    ''' Without it, ASP.NET throws the "must be placed inside a form tag with runat=server" error
    ''' during export.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As System.Web.UI.Control)

    End Sub

End Class
