' Stand-in for the hospital's sign-in, which is outside this program: it puts the UserCode,
' HoCode and DoCode it is given into the Session and returns to ReturnUrl. No password is asked.
Public Class SignInStub
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request("UserCode") <> "" Then
            Session("UserCode") = Request("UserCode")
            Session("HoCode") = Request("HoCode")
            Session("DoCode") = Request("DoCode")
            Response.Redirect(If(Request("ReturnUrl") <> "", Request("ReturnUrl"), "/"))
        End If
    End Sub
End Class
