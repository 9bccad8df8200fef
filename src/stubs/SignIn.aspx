<%@ Page Language="VB" %>
<%-- Stand-in for the hospital's sign-in, which is not part of this project: it asks for a user code and a
     hospital code, keeps them in the session as the real sign-in does, and returns to ReturnUrl. No password. --%>
<script runat="server">
    Protected Sub Page_Load(sender As Object, e As EventArgs)
        If IsPostBack AndAlso txtUserCode.Text.Trim <> "" AndAlso txtHoCode.Text.Trim <> "" Then
            Session("UserCode") = txtUserCode.Text.Trim
            Session("HoCode") = txtHoCode.Text.Trim
            Response.Redirect(Request.QueryString("ReturnUrl"))
        End If
    End Sub
</script>
<html>
<head>
    <title>Sign in</title>
</head>
<body>
    <form id="SignIn" runat="server">
        User code <asp:TextBox ID="txtUserCode" runat="server" />
        Hospital code <asp:TextBox ID="txtHoCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
    </form>
</body>
</html>
