<%@ Application Inherits="ESWeb.Global" %>
