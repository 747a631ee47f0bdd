<%@ Page AutoEventWireup="false" Inherits="WebMeteo.WebForm1" %>
<%@ Register TagPrefix="uc1" TagName="WeatherControl" Src="WeatherControl.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Météo</title></head>
<body>
	<form id="Form1" method="post" runat="server">
		<uc1:WeatherControl id="WeatherControl1" runat="server" />
	</form>
</body>
</html>
