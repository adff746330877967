' ASP.NET master page that creates a CGlobal object when constructed and leaves its Load handler
' empty.
Partial Class MasterPage
    Inherits System.Web.UI.MasterPage

    Private globalObject As New CGlobal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

End Class
