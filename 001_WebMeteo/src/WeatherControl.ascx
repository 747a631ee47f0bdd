<%@ Control AutoEventWireup="false" Inherits="WebMeteo.WeatherControl" %>
<asp:Label id="LabelWeatherXML" runat="server" Visible="false" />
<asp:DataList id="RepeaterWeather" runat="server" RepeatDirection="Horizontal">
	<ItemTemplate>
		<asp:Label id="LabelDate" runat="server" /><br />
		<asp:Image id="ImageTempMeteoJour" runat="server" />
		<asp:Image id="ImageTempMeteoNuit" runat="server" /><br />
		Max : <asp:Label id="LabelTempMax" runat="server" /><br />
		Min : <asp:Label id="LabelTempMin" runat="server" /><br />
		Humidité : <asp:Label id="LabelHumidite" runat="server" /> %
	</ItemTemplate>
</asp:DataList>
