' Stand-in for the program's sign-in page, which is not in this repository.

Public Class Stub_Login
    Inherits System.Web.UI.Page

    Protected litMessage As System.Web.UI.WebControls.Literal
    Protected phForm As System.Web.UI.WebControls.PlaceHolder

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim name As String = Request("UserName")
        If String.IsNullOrEmpty(name) Then Return
        FormsAuthentication.SetAuthCookie(name, False)
        If Not String.IsNullOrEmpty(Request("ReturnUrl")) Then Response.Redirect(Request("ReturnUrl"))
        litMessage.Text = "Signed in as " & Server.HtmlEncode(name)
        phForm.Visible = False
    End Sub
End Class
