' Stand-in for the report viewer control of Microsoft.ReportViewer.WebForms, which no package
' serves here. A report server can't be had, so it renders a plain box naming the report and
' its server, and only what ReportViewer.aspx sets.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Enum ProcessingMode
    Local
    Remote
End Enum

Public Class ServerReport
    Public Property ReportServerUrl As Uri
    Public Property ReportPath As String
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class ReportViewer
    Inherits WebControl

    Public Property ProcessingMode As ProcessingMode

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property ServerReport As New ServerReport

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<div id=""{0}"" style=""border:1px solid gray;padding:1em"">", ClientID)
        writer.WriteEncodedText(String.Format("Report {0} from {1} ({2})", ServerReport.ReportPath, ServerReport.ReportServerUrl, ProcessingMode))
        writer.Write("</div>")
    End Sub
End Class
