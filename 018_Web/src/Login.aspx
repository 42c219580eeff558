<%@ Page Language="C#" Inherits="Fenrirex.Web.Login" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <meta charset="utf-8" />
  <title><%: SiteConfig.Title %></title>
  <link rel="stylesheet" href="assets/css/portal.css" />
  <script src="assets/js/portal.js"></script>
</head>
<body>
  <img src="<%: SiteConfig.LogoPath %>" alt="" />
  <h1><%: SiteConfig.DisplayText %></h1>
  <form id="login" runat="server">
    <p><label>Username <input id="username" name="username" autocomplete="username" /></label></p>
    <div id="challenge"></div>
    <p><label><%: PassText %> <input id="password" name="password" type="password" autocomplete="off" /></label></p>
    <p><button type="submit">Sign in</button></p>
  </form>
  <p><a id="alternate" hidden>Sign in with your password</a> <a id="reset" href="Reset.aspx" hidden>Forgotten your password?</a></p>
  <script>portal.login();</script>
</body>
</html>
