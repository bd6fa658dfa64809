Namespace ASP
    ' The site's application class; global.asax.compiled has the host create it.
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
