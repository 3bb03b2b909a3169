Imports System.Web

Namespace ASP
    ' The site's application class, named by the page's designer; the site needs no Global.asax file.
    Public Class global_asax
        Inherits HttpApplication
    End Class
End Namespace
