Imports System.IO
Imports System.Web

Namespace Cylaza.Sysatro.CAS.Core

    Public Class GenFunction

        ''' <summary>
        ''' A visitor who has not signed in goes to the sign-in page, which is handed back the address asked for.
        ''' </summary>
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            If ctx.Session("DoCode") Is Nothing Then
                ctx.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl))
            End If
        End Sub

        ''' <summary>
        ''' Appends the time, the message and the exception to App_Data/ErrorLog.txt.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Option1 As String, ByVal Option2 As String)
            File.AppendAllText(Hosting.HostingEnvironment.MapPath("~/App_Data/ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & vbCrLf & ex.ToString() & vbCrLf)
        End Sub

    End Class

End Namespace
