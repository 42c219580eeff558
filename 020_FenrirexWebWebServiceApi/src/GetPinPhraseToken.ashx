<%@ WebHandler Class="Fenrirex.Web.WebServiceApi.GetPinPhraseToken" %>
