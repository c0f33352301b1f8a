' Stand-in for the sign-in page of the larger program, which is not rebuilt here: it signs in a user of the
' USERS table by user code (no password) and sends the browser back to the page that asked for it.
Imports System.Web.UI.WebControls

Public Class SignInStandIn
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserCode As TextBox
    Protected WithEvents btnSignIn As Button
    Protected WithEvents lblMessage As Label

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSignIn.Click
        Dim dt As DataTable = New ClassDbFunctions().GetDataTable("SELECT * FROM USERS WHERE US_CODE = @p0", txtUserCode.Text.Trim())
        If dt.Rows.Count = 0 Then
            lblMessage.Text = "Unknown user."
            Exit Sub
        End If
        Session("UserCode") = dt.Rows(0)("US_CODE") & ""
        Session("UserName") = dt.Rows(0)("USC_NAME") & ""
        Session("HoCode") = dt.Rows(0)("HO_CODE") & ""
        Response.Redirect(If(String.IsNullOrEmpty(Request("ReturnUrl")), "~/", Request("ReturnUrl")))
    End Sub
End Class
