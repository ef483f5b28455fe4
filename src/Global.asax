<%@ Application Inherits="wedding.Global" %>
