Namespace ASP

    ''' <summary>
    ''' The application class of the site, registered by Global.asax.
    ''' </summary>
    Public Class GlobalParam
        Inherits System.Web.HttpApplication
    End Class

End Namespace
