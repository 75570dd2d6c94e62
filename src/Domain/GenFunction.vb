Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Domain
    Public Class GenFunction
        ''' <summary>
        ''' Runs the script in the browser once the page, or its UpdatePanel, is back from the
        ''' server. The page passes the flag False with its errors and True otherwise; both run the same way.
        ''' </summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal flag As Boolean)
            ScriptManager.RegisterStartupScript(page, page.GetType(), script, script, True)
        End Sub

        ''' <summary>
        ''' Appends the message, the two details and the exception to App_Data/Error.log.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal detail1 As String, ByVal detail2 As String)
            File.AppendAllText(HttpContext.Current.Server.MapPath("~/App_Data/Error.log"),
                String.Format("{0:u} {1} {2} {3}{4}{5}{4}", DateTime.Now, message, detail1, detail2, Environment.NewLine, ex))
        End Sub
    End Class
End Namespace
