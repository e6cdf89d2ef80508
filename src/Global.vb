Namespace ASP
    ''' <summary>The application class the page's ApplicationInstance property is typed as.</summary>
    Public Class global_asax
        Inherits HttpApplication
    End Class
End Namespace
