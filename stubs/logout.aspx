<%-- Stand-in for the program's sign-out page, which is not in this repository. --%>
<%@ Page Inherits="Stub_Logout" %>
<html><body>Signed out. <a href="login.aspx">Sign in</a></body></html>
