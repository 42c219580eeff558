<%@ Application Inherits="Fenrirex.Web.WebServiceApi.Global_asax" %>
