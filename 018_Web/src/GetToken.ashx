<%@ WebHandler Language="C#" Class="Fenrirex.Web.GetToken" %>
