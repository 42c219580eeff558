<%@ WebHandler Language="C#" Class="Fenrirex.Web.Admin.GetToken" %>
