Namespace ASP
    ' The application class that ASP.NET makes from Global.asax; the page's ApplicationInstance names it.
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
