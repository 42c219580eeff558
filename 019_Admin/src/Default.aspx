<%@ Page Language="C#" Inherits="Fenrirex.Web.Admin.Default" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <meta charset="utf-8" />
  <title><%: SiteConfig.Title %></title>
  <link rel="stylesheet" href="assets/css/admin.css" />
  <script src="assets/js/admin.js"></script>
</head>
<body>
  <h1><%: SiteConfig.DisplayText %></h1>
  <form id="form1" runat="server" onsubmit="return false">
    <p>Signed in as <b id="name"></b> (<span id="role"></span>). <button type="button" id="logout">Sign out</button></p>
    <p id="message" role="status"></p>

    <fieldset><legend>Find users</legend>
      <select id="domain"></select> <input id="search" placeholder="Name or account" />
      <button type="button" id="find">Find</button>
      <table><tbody id="users"></tbody></table></fieldset>

    <div id="user" hidden>
      <h2 id="account"></h2>
      <fieldset><legend>Account</legend>
        <label>Mobile number <input data-field="MobileNumber" type="tel" /></label>
        <label><input data-field="MobilePrivate" type="checkbox" /> private</label>
        <label><input data-field="Disabled" type="checkbox" /> disabled</label>
        <label><input data-field="LockedOut" type="checkbox" /> locked out</label>
        <label><input data-field="EnableRemoteSeed" type="checkbox" /> devices use the remote seed</label></fieldset>
      <fieldset data-licence="HasMfaLicence"><legend>PINgrid</legend>
        <label><input data-field="PinGridEnabled" type="checkbox" /> enabled</label>
        <label><input data-field="PinGridMIPMustChange" type="checkbox" /> pattern must change</label>
        <label><input data-field="PinGridMIPNeverExpires" type="checkbox" /> pattern never expires</label>
        <label><input data-field="PinGridEnable2FA" type="checkbox" /> two-factor</label>
        <label><input data-field="PinGridRequire2FA" type="checkbox" /> two-factor required</label>
        <p><label>New pattern: squares in order, from 0 along the rows <input id="mip" placeholder="0,1,2,3" /></label>
          <button type="button" id="set-mip">Set pattern</button></p>
        <p><label>Verification row of device <select id="grid-device"></select></label> <input id="line" type="number" min="1" />
          <button type="button" id="matrix-line">Show row</button> <output id="line-value"></output></p></fieldset>
      <fieldset data-licence="HasMfaLicence"><legend>PINphrase</legend>
        <label><input data-field="PinPhraseEnabled" type="checkbox" /> enabled</label>
        <label><input data-field="PinPhraseAnswersMustChange" type="checkbox" /> answers must change</label>
        <label><input data-field="PinPhraseEnable2FA" type="checkbox" /> two-factor</label>
        <label><input data-field="PinPhraseRequire2FA" type="checkbox" /> two-factor required</label>
        <label>Code length <input data-field="PinPhraseCodeLength" type="number" /></label>
        <p><label>New codeword <input id="codeword" /></label> <button type="button" id="set-codeword">Reset codeword</button>
          <button type="button" id="pinphrase-token">Show challenge</button> <output id="challenge"></output></p></fieldset>
      <fieldset data-licence="HasMfaLicence"><legend>PINpass</legend>
        <label><input data-field="PinPassEnabled" type="checkbox" /> enabled</label>
        <label><input data-field="PinPassPINMustChange" type="checkbox" /> PIN must change</label>
        <label><input data-field="PinPassPINisADpassword" type="checkbox" /> PIN is the Windows password</label>
        <label><input data-field="PinPassPINOn" type="checkbox" /> PIN set</label>
        <label>Code length <input data-field="PinPassOTPLength" type="number" /></label>
        <label>Codes a message <input data-field="PinPassTokensPerMessage" type="number" /></label>
        <p><label>New PIN <input id="pin" type="password" autocomplete="off" /></label> <button type="button" id="set-pin">Set PIN</button></p></fieldset>
      <fieldset id="override" data-licence="HasMfaLicence"><legend>Emergency override</legend>
        <label><input data-field="EmergencyOverrideEnabled" type="checkbox" /> enabled</label>
        <label>Code <input data-field="EmergencyOverrideCode" autocomplete="off" /></label>
        <label>Expires after <select data-field="EmergencyOverrideExpiryMethod" id="expiry"></select></label>
        <label><input data-field="EmergencyOverrideUseADpassword" type="checkbox" /> use the Windows password</label></fieldset>
      <p><button type="button" id="save">Save changes</button> <button type="button" id="send-token" data-licence="HasMfaLicence">Send a token now</button></p>
      <fieldset data-licence="HasMfaLicence"><legend>Devices</legend>
        <table><thead><tr><th>Enabled</th><th>Type</th><th>ID</th><th></th></tr></thead><tbody id="devices"></tbody></table>
        <p><select id="device-type"></select> <input id="device-id" placeholder="Device ID" />
          <label><input id="device-enabled" type="checkbox" checked /> enabled</label>
          <button type="button" id="add-device">Add device</button></p></fieldset>
      <fieldset data-licence="HasMfaLicence"><legend>Check a one-time code</legend>
        <input id="otc" autocomplete="off" /> <button type="button" id="check-otc">Check</button></fieldset>
      <fieldset><legend>Windows password</legend>
        <label>New password <input id="new-password" type="password" autocomplete="new-password" /></label>
        <button type="button" id="change-password">Reset password</button>
        <ul id="policy" data-licence="HasPsmLicence"></ul></fieldset>
    </div>
  </form>
  <script>admin.home();</script>
</body>
</html>
