<%@ Application Language="C#" Inherits="Fenrirex.Web.Global" %>
