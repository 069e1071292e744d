<%@ Control Inherits="UserControl_Menu" %>
<div class="menu"><a href="../logout.aspx">Sign out</a></div>
