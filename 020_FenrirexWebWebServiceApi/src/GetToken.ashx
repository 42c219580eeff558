<%@ WebHandler Class="Fenrirex.Web.WebServiceApi.GetToken" %>
