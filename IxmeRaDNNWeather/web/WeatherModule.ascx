<%@ Control AutoEventWireup="false" Inherits="IxmeRa.DNN.Weather.WeatherModule" %>
<%@ Register TagPrefix="ixmera" Namespace="IxmeRa.Weather" Assembly="IxmeRaWeather" %>
<ixmera:Search id="s" runat="server" />
<ixmera:Weather id="w" runat="server" />
