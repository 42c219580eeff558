<%@ Page Language="C#" Inherits="Fenrirex.Web.Default" %>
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
  <h1><%: WebConfig.DisplayText %></h1>
  <form id="form1" runat="server" onsubmit="return false">
    <p>Signed in as <b id="name"></b>. <button type="button" id="logout">Sign out</button> <a href="<%: WebConfig.UserGuideUrl %>">User guide</a></p>
    <p id="message" role="status"></p>
    <p id="must-change" hidden>Your passcode must be changed before you go on.</p>

    <fieldset data-show="ShowPinPassPin"><legend>PINpass PIN</legend>
      <label>New PIN <input id="pin" type="password" autocomplete="off" /></label>
      <button type="button" id="update-pin">Change PIN</button></fieldset>

    <fieldset data-show="ShowPinGridMIP"><legend>PINgrid pattern</legend>
      <label>Squares of your pattern in order, numbered from 0 along the rows <input id="mip" placeholder="0,1,2,3,4,5" /></label>
      <button type="button" id="update-mip">Change pattern</button></fieldset>

    <fieldset data-show="ShowPinPhrase"><legend>PINphrase answers</legend>
      <div id="questions"></div>
      <button type="button" id="update-answers">Change answers</button></fieldset>

    <fieldset data-show="ShowMobileNumber"><legend>Mobile number</legend>
      <label>Number <input id="mobile" type="tel" /></label>
      <button type="button" id="update-mobile">Change number</button></fieldset>

    <fieldset data-show="ShowUpdateWindowsPassword"><legend>Windows password</legend>
      <label>New password <input id="new-password" type="password" autocomplete="new-password" /></label>
      <button type="button" id="change-password">Change password</button>
      <p id="policy-rules"></p>
      <ul id="policy"></ul></fieldset>

    <fieldset data-show="ShowUnlockWindowsAccount"><legend>Windows account</legend>
      <button type="button" id="unlock">Unlock my account</button></fieldset>

    <fieldset data-show="ShowPinGridDevices"><legend>Token devices</legend>
      <table><thead><tr><th>Enabled</th><th>Type</th><th>ID</th><th></th></tr></thead><tbody id="devices"></tbody></table>
      <p data-show="ShowAddNewTokenDevice"><select id="device-type"></select> <input id="device-id" placeholder="Device ID" />
        <label><input id="device-enabled" type="checkbox" checked /> enabled</label>
        <button type="button" id="add-device">Add device</button></p></fieldset>
  </form>
  <script>portal.home();</script>
</body>
</html>
