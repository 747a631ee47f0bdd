<%@ Page %>
<%@ Register TagPrefix="wp" Namespace="Meteo" Assembly="Meteo" %>
<!DOCTYPE html>
<html>
<head><title>Météo</title></head>
<body>
	<wp:wpMeteo id="MeteoVertical" runat="server" codeVilleMeteo="FRXX0076" nombreJoursMeteo="3"
		surl="http://127.0.0.1:8091/weather/local/" />
	<wp:wpMeteo id="MeteoHorizontal" runat="server" affichageHor="true" codeVilleMeteo="FRXX0076" nombreJoursMeteo="3"
		surl="http://127.0.0.1:8091/weather/local/" />
</body>
</html>
