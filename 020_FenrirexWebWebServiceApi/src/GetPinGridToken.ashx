<%@ WebHandler Class="Fenrirex.Web.WebServiceApi.GetPinGridToken" %>
