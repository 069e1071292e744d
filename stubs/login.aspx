<%-- Stand-in for the program's sign-in page, which is not in this repository. --%>
<%@ Page Inherits="Stub_Login" %>
<html><body>
<asp:Literal ID="litMessage" runat="server" />
<asp:PlaceHolder ID="phForm" runat="server">
<form method="get" action="login.aspx">User name: <input type="text" name="UserName" /> <input type="submit" value="Sign in" /></form>
</asp:PlaceHolder>
</body></html>
