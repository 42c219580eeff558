<%@ Page Language="C#" Inherits="Fenrirex.Web.Admin.Login" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <meta charset="utf-8" />
  <title><%: SiteConfig.Title %></title>
  <link rel="stylesheet" href="assets/css/admin.css" />
  <script src="assets/js/admin.js"></script>
</head>
<body>
  <h1><%: SiteConfig.DisplayText %></h1>
  <form id="login" runat="server">
    <p><label>Username <input id="username" name="username" autocomplete="username" /></label></p>
    <div id="challenge"></div>
    <p><label><%: PassText %> <input id="password" name="password" type="password" autocomplete="off" /></label></p>
    <p><button type="submit">Sign in</button></p>
  </form>
  <script>admin.login();</script>
</body>
</html>
