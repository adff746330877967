Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' The pages as a browser gets them from the program that run.sh starts (http://localhost:8080/),
' on rows that each test writes into its WGRData database.
Public Class PageTests

    Private Const Site As String = "http://localhost:8080/"
    Private Const WGRData As String = "Data Source=localhost;Initial Catalog=WGRData;User ID=wgr;Password=wgr"
    Private ReadOnly Fresh As String = Now.AddMinutes(-5).ToString("yyyy-MM-dd HH:mm:ss")
    Private ReadOnly LogFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data/WGRWebApp.log")

    Private Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Using connection As New SqlConnection(WGRData)
            connection.Open()
            Dim command As New SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' A node with its settings, its current reading (none when errors is Nothing) and its history.
    Private Sub WriteNode(ByVal id As Integer, ByVal detail As String, ByVal config As String, ByVal max As Double, ByVal precision As Integer,
                          ByVal reading As Double, ByVal errors As String, ByVal limit As String, ByVal ParamArray history() As Double)
        Execute("INSERT INTO NodeSettings VALUES (@p0, @p1, @p2, @p3, 0, @p4, @p5)", id, "Node " & id, detail, config, max, precision)
        If errors IsNot Nothing Then
            Execute("INSERT INTO Readings_Current VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", id, Fresh, reading, errors, CStr(limit = "Below").ToUpper, CStr(limit = "Above").ToUpper)
        End If
        For Each value In history
            Execute("INSERT INTO Readings_EngValue VALUES (@p0, @p1, @p2)", id, Fresh, value)
        Next
    End Sub

    ' Readings.aspx posted back as a click on the button posts it.
    Private Function PostBack(ByVal client As WebClient, ByVal page As String, ByVal button As String, ByVal caption As String) As String
        Dim form As New Specialized.NameValueCollection
        For Each field As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(field.Groups(1).Value, field.Groups(2).Value)
        Next
        form.Add("ctl00$ContentPlaceHolder1$" & button, caption)
        Return Text.Encoding.UTF8.GetString(client.UploadValues(Site & "Readings.aspx", form))
    End Function

    Private Sub ClearNodes()
        Execute("DELETE FROM NodeSettings; DELETE FROM Readings_Current; DELETE FROM Readings_EngValue")
    End Sub

    <Fact>
    Public Sub DefaultListsTheNodesWithTheirReadings()
        ClearNodes()
        WriteNode(1, "ANALOG", "", 10, 2, 4.25, "", "")
        WriteNode(2, "BINARY-O/O", "", 1, 0, 0, Nothing, "")
        Dim page = New WebClient().DownloadString(Site & "Default.aspx")
        Assert.Contains("<h1><span id=""ctl00_Label1"">WGR Readings</span></h1>", page)
        Assert.Contains("<td>1</td><td>Node 1</td><td>ANALOG</td><td>" & Fresh & "</td><td>4.25</td>", page)
        Assert.Contains("<td>2</td><td>Node 2</td><td>BINARY-O/O</td><td>&nbsp;</td><td>&nbsp;</td>", page)
    End Sub

    <Fact>
    Public Sub ReportViewerShowsTheViewerNamingItsReport()
        Dim page = New WebClient().DownloadString(Site & "ReportViewer.aspx")
        Assert.Matches("id=""ctl00_ContentPlaceHolder1_ReportViewer1""[^>]*>Report /WGR/Readings from http://localhost/ReportServer \(Remote\)<", page)
    End Sub

    <Fact>
    Public Sub ReadingsShowsEachNodesStatusColourAndFormattedReading()
        ClearNodes()
        WriteNode(1, "ANALOG", "", 10, 2, 5, "ERROR", "Below")
        WriteNode(2, "ANALOG", "EnableVerify=True", 5, -1, 3, "", "", 3, 3, 0)
        Execute("INSERT INTO Readings_EngValue VALUES (2, @p0, 4)", Now.AddDays(-3).ToString("yyyy-MM-dd HH:mm:ss"))
        WriteNode(3, "ANALOG", "EnableVerify=True", 50, -1, 3, "", "", 3, 4)
        WriteNode(4, "ANALOG", "", 500, -1, 7.26, "", "Below", 7, 7)
        WriteNode(5, "ANALOG", "", 2000, -1, 1234.7, "", "Above")
        WriteNode(6, "ANALOG", "", 10, 1, 0, Nothing, "")
        WriteNode(7, "BINARY-T/F", "", 1, 0, 1, "", "")
        WriteNode(8, "BINARY-O/O", "", 1, 0, 0, "", "")
        WriteNode(9, "BINARY-A/I", "", 1, 0, -1, "", "")
        Dim client As New WebClient()
        Dim page = client.DownloadString(Site & "Readings.aspx")
        ' The same rows again after a postback, here a click on the alarm button.
        For Each shown In {page, PostBack(client, page, "Button1", "Alarm Status")}
            For Each expected In {"1|LightPink|5.00|Error", "2|LightYellow|3.000|Verify", "3|White|3.00|OK", "4|PeachPuff|7.3|Lower Ctl Limit",
                                  "5|PeachPuff|1235|Upper Ctl Limit", "6|LightGrey||Inactive", "7|White|TRUE|OK", "8|White|OFF|OK", "9|White|INACTIVE|OK"}
                Dim row = Regex.Match(shown, "<tr style=""background-color:(\w+);"">\s*<td>" & expected.Split("|"c)(0) & "</td>.*?lblReading_\d+"">(.*?)</span>.*?lblError_\d+"">(.*?)</span>", RegexOptions.Singleline)
                Assert.Equal(expected, expected.Split("|"c)(0) & "|" & row.Groups(1).Value & "|" & row.Groups(2).Value & "|" & row.Groups(3).Value)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ReadingsWithoutNodesLogsTheErrorAndStillShowsTheAlarmButton()
        ClearNodes()
        Dim logged = IO.File.ReadAllLines(LogFile).Length
        Dim page = New WebClient().DownloadString(Site & "Readings.aspx")
        Assert.Contains("id=""ctl00_ContentPlaceHolder1_Button1"" style=""background-color:", page)
        Assert.Contains(IO.File.ReadAllLines(LogFile).Skip(logged), Function(line) line.EndsWith(vbTab & "Default.aspx.vb" & vbTab & "GetDuplicateData() Error;ExecuteReader: CommandText property has not been initialized"))
    End Sub

    <Fact>
    Public Sub AlarmButtonIsRedWhileAnExcursionIsDetectedElseLime()
        For Each status In {"TRUE", "FALSE"}
            Execute("UPDATE ExcursionDetect SET Status = @p0", status)
            Dim page = New WebClient().DownloadString(Site & "Readings.aspx")
            Assert.Contains("id=""ctl00_ContentPlaceHolder1_Button1"" style=""background-color:" & If(status = "TRUE", "Red", "Lime") & ";""", page)
        Next
    End Sub

    <Fact>
    Public Sub ExportDownloadsEveryRowOfTheGridAlone()
        ClearNodes()
        For id = 1 To 12
            WriteNode(id, "ANALOG", "", 10, 1, id, "", "")
        Next
        Dim client As New WebClient()
        Dim page = client.DownloadString(Site & "Readings.aspx")
        Assert.DoesNotContain("<td>11</td>", page)
        Dim logged = IO.File.ReadAllLines(LogFile).Length
        Dim file = PostBack(client, page, "Export_Button", "Export to Excel")
        Assert.Equal("attachment;filename=FileName.xls", client.ResponseHeaders("content-disposition"))
        Assert.Equal("application/vnd.xls", client.ResponseHeaders("Content-Type"))
        Assert.Equal(12, Regex.Matches(file, "<td>\d+</td><td>Node \d+</td>").Count)
        Assert.Matches("^<div>\s*<table .*</table>\s*</div>$", file.Replace(vbCr, "").Replace(vbLf, ""))
        Assert.Equal({"Enter Page_Load()", "Enter Export_Button_Click()"}, IO.File.ReadAllLines(LogFile).Skip(logged).Select(Function(line) line.Split(vbTab)(2)))
    End Sub

End Class
