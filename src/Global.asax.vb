Namespace ASP

    ''' <summary>
    ''' The application class, named by the master page's ApplicationInstance.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
