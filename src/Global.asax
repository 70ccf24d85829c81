<%@ Application Inherits="Sydavia.Global_asax" %>
