<%@ Page AutoEventWireup="false" Inherits="IxmeRa.Controls.Helpers.Example.ExamplePage" %>
<%@ Register TagPrefix="ixmera" Namespace="IxmeRa.Controls.Helpers.WebControls" Assembly="IxmeRaControlsHelpers" %>
<html>
<head><title>IxmeRa helpers</title></head>
<body>
<form id="form" runat="server">
  <h3>Email</h3>
  From <asp:TextBox id="mailFrom" runat="server" Text="site@localhost" />
  To <asp:TextBox id="mailTo" runat="server" Text="visitor@localhost" />
  Subject <asp:TextBox id="subject" runat="server" Text="Hello" /><br />
  <asp:TextBox id="body" runat="server" TextMode="MultiLine" Text="A message from the helpers' example." />
  Attachments, a path a line: <asp:TextBox id="attachments" runat="server" TextMode="MultiLine" /><br />
  <ixmera:OneClickButton id="send" runat="server" Text="Send with attachments" />
  <ixmera:OneClickButton id="sendWithout" runat="server" Text="Send without attachments" />
  <ixmera:OneClickLinkButton id="sendMultiple" runat="server" Text="Send with SendMailMultipleAttachments" />
  <asp:Label id="mailResult" runat="server" />

  <h3>Impersonation</h3>
  Domain <asp:TextBox id="domain" runat="server" />
  User name <asp:TextBox id="username" runat="server" />
  Password <asp:TextBox id="password" runat="server" TextMode="Password" />
  <ixmera:OneClickButton id="impersonate" runat="server" Text="Impersonate" />
  <asp:Label id="identityResult" runat="server" />

  <h3>Controls</h3>
  <asp:Panel id="panel" runat="server">The panel</asp:Panel>
  <ixmera:OneClickButton id="toggle" runat="server" Text="Toggle" />
  <ixmera:OneClickButton id="serverToggle" runat="server" Text="ServerToggle" />
  <ixmera:OneClickButton id="clientToggle" runat="server" Text="ClientToggle" />

  <h3>Parameters of the query string</h3>
  <asp:Label id="parameters" runat="server" />

  <h3>Localization</h3>
  <asp:DropDownList id="translated" runat="server">
    <asp:ListItem Text="xml.Day.Monday" />
    <asp:ListItem Text="xsl.Wind" />
    <asp:ListItem Text="xml.Conditions.SunnyDay" />
  </asp:DropDownList>
</form>
</body>
</html>
