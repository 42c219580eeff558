<%@ WebHandler Class="Fenrirex.Web.WebServiceApi.GetPinPassToken" %>
