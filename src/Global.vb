Namespace ASP
    ''' <summary>The application class that Global.asax names; the page reaches it through ApplicationInstance.</summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
