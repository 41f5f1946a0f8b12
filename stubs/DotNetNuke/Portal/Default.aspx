<%@ Page Inherits="DotNetNuke.Portal.DefaultPage" %>
<%-- The stand-in portal's page: shows the module instances that Portal.config lists. --%>
<html>
<head><title>Stand-in portal</title></head>
<body>
<form id="form" runat="server">
  <a href="Login.aspx">Sign in</a>
  <asp:PlaceHolder id="modules" runat="server" />
</form>
</body>
</html>
