<%@ Page Inherits="DotNetNuke.Portal.LoginPage" %>
<%-- The stand-in portal's sign-in page, for the users that Portal.config lists. --%>
<html>
<head><title>Sign in</title></head>
<body>
<form id="form" runat="server">
  User name: <asp:TextBox id="username" runat="server" />
  Password: <asp:TextBox id="password" runat="server" TextMode="Password" />
  <asp:Button id="signin" runat="server" Text="Sign in" />
  <asp:Label id="message" runat="server" />
</form>
</body>
</html>
