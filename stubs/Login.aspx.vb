' Stand-in for the hospital system's sign-in, which this code leaves out:
' takes a doctor code into Session("DoCode") and goes back to ReturnUrl.
Public Class Login
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            Session("DoCode") = Request.Form("DoCode")
            Response.Redirect(If(Request("ReturnUrl"), "~/EMRTemplate.aspx?Type=10"))
        End If
    End Sub
End Class
