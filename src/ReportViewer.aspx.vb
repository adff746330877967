Public Partial Class ReportViewer
    Inherits System.Web.UI.Page

End Class
