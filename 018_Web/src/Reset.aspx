<%@ Page Language="C#" Inherits="Fenrirex.Web.Reset" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <meta charset="utf-8" />
  <title><%: WebConfig.Title %></title>
  <link rel="stylesheet" href="assets/css/portal.css" />
  <script src="assets/js/portal.js"></script>
</head>
<body>
  <img src="<%: WebConfig.LogoPath %>" alt="" />
  <h1>Reset your password</h1>
  <form id="reset" runat="server">
    <div class="status-<%: StatusValue %>">
      <p class="getuser">Enter your username and choose where the reset code goes.</p>
      <p class="getcode">A reset code is on its way. Enter it to sign in, then set a new password.</p>
      <p class="failed">The code is wrong or has expired.</p>
      <p><label>Username <input id="username" name="username" value="<%: UsernameValue %>" /></label></p>
      <p><label>Send the code by <select id="type-select" name="type-select">
        <option value="SMS">SMS</option>
        <option value="Email">E-mail</option>
      </select></label></p>
      <p class="code"><label>Code <input id="code" name="code" autocomplete="off" /></label></p>
      <p><button type="submit">Continue</button> <a href="Login.aspx">Back to sign-in</a></p>
    </div>
  </form>
  <script>portal.reset();</script>
</body>
</html>
