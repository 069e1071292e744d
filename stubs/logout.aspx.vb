' Stand-in for the program's sign-out page, which is not in this repository.

Public Class Stub_Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        FormsAuthentication.SignOut()
    End Sub
End Class
