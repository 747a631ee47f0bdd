<%@ Application Inherits="WebMeteo.Global" %>
