<%@ WebService Class="Fenrirex.Web.WebServiceApi.WSAPI" %>
