Imports Fenrirex.Core

Public Class Global_asax
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once when the application domain starts, before any handler serves a request.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        'Call custom code for setting calendar
        Calendar.SetGregorianCalendar(Nothing)
    End Sub
End Class
