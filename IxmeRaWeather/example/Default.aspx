<%@ Page %>
<%@ Register TagPrefix="ixmera" Namespace="IxmeRa.Weather" Assembly="IxmeRaWeather" %>
<html>
<head><title>IxmeRa weather</title></head>
<body>
<form id="form" runat="server">
  <ixmera:Search id="search" runat="server" />
  <h3>Postback mode</h3>
  <ixmera:Weather id="today" runat="server" WeatherStyle="Today" HyperLinkMode="Postback" Title="Actual" Timestamp="True" />
  <h3>Query-string mode, in Celsius</h3>
  <ixmera:Weather id="paris" runat="server" WeatherStyle="Today" HyperLinkMode="QueryString" WeatherLocation="FRXX0076" WeatherUnit="Celsius" />
</form>
</body>
</html>
