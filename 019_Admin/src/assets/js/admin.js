// The admin portal pages' script: it calls the pages' page methods (POST Page.aspx/Method with the
// arguments as JSON; the answer is {"d": result}, an error {"Message": ...}) and shows the answers.
// Options the licence doesn't cover (settings HasMfaLicence, HasPsmLicence) stay hidden.
var admin = (function () {
  function $(id) { return document.getElementById(id); }
  function call(page, method, args) {
    return fetch(page + "/" + method, { method: "POST", credentials: "same-origin",
      headers: { "Content-Type": "application/json; charset=utf-8" }, body: JSON.stringify(args || {}) })
      .then(function (r) {
        return r.json().catch(function () { return {}; }).then(function (j) {
          if (!r.ok) throw new Error(j.Message || r.statusText);
          return j.d;
        });
      });
  }
  function text(s) { var e = document.createElement("span"); e.textContent = s == null ? "" : s; return e.innerHTML; }
  function on(id, f) { $(id).addEventListener("click", f); }
  function options(list) {
    return list.map(function (t) { return '<option value="' + text(t.Item2) + '">' + text(t.Item1) + "</option>"; }).join("");
  }

  function login() {
    $("username").addEventListener("change", function () {
      var name = $("username").value, q = "&accountName=" + encodeURIComponent(name);
      if (!name) return;
      call("Login.aspx", "GetTechnologies", { username: name }).then(function (t) {
        var html = "";
        if (t.PinGridEnabled && !t.PinGridRequire2FA) html += '<p><img alt="PINgrid" src="GetToken.ashx?type=pingrid' + q + '"></p>';
        $("challenge").innerHTML = html;
        if (t.PinPhraseEnabled && !t.PinPhraseRequire2FA)
          fetch("GetToken.ashx?type=pinphrase" + q).then(function (r) { return r.text(); })
            .then(function (s) { $("challenge").insertAdjacentHTML("beforeend", "<p>" + text(s) + "</p>"); });
      });
    });
  }

  function home() {
    var settings, domain, account, user;
    function failed(e) { $("message").textContent = e.message; }
    function act(method, args, message) {
      args.domain = domain; args.account = account;
      return call("Default.aspx", method, args).then(function (d) { $("message").textContent = message; open(); return d; }, failed);
    }
    function open() {
      call("Default.aspx", "GetUser", { domain: domain, account: account }).then(function (u) {
        user = u;
        $("user").hidden = false;
        $("account").textContent = domain + "\\" + u.AccountName + " " + [u.FirstName, u.LastName].join(" ").trim();
        document.querySelectorAll("[data-field]").forEach(function (e) {
          if (e.type === "checkbox") e.checked = u[e.dataset.field]; else e.value = u[e.dataset.field] == null ? "" : u[e.dataset.field];
        });
        var devices = u.Devices || [];
        $("devices").innerHTML = devices.map(function (d) {
          return '<tr><td><input type="checkbox" data-id="' + text(d.tokenID) + '"' + (d.isEnabled ? " checked" : "") + "></td><td>" +
            text(d.tokenNiceType) + "</td><td>" + text(d.tokenID) + '</td><td><button type="button" data-id="' + text(d.tokenID) + '">Delete</button></td></tr>';
        }).join("");
        $("grid-device").innerHTML = devices.map(function (d) { return "<option>" + text(d.tokenID) + "</option>"; }).join("");
      }, failed);
    }

    call("Default.aspx", "GetSettings").then(function (s) {
      settings = s;
      $("name").textContent = s.Name;
      $("role").textContent = s.Role;
      $("device-type").innerHTML = options(s.TokenTypes);
      $("expiry").innerHTML = options(s.EmergencyOverrideExpiryMethods);
      document.querySelectorAll("[data-licence]").forEach(function (e) { e.hidden = !s[e.dataset.licence]; });
      $("override").hidden = !s.HasMfaLicence || !s.AllowEmergencyOverride;
      return Promise.all([call("Default.aspx", "GetDomains"), call("Default.aspx", "GetRealms")]);
    }).then(function (lists) {
      $("domain").innerHTML = lists[0].concat(lists[1]).map(function (d) { return "<option>" + text(d) + "</option>"; }).join("");
    }).catch(failed);

    on("find", function () {
      call("Default.aspx", "GetUsers", { domain: $("domain").value, search: $("search").value }).then(function (users) {
        $("users").innerHTML = users.map(function (u) {
          return "<tr><td>" + text(u.AccountName) + "</td><td>" + text(u.FirstName) + "</td><td>" + text(u.LastName) +
            '</td><td><button type="button" data-account="' + text(u.AccountName) + '">Open</button></td></tr>';
        }).join("") || "<tr><td>No users found.</td></tr>";
      }, failed);
    });
    $("users").addEventListener("click", function (e) {
      if (!e.target.dataset.account) return;
      domain = $("domain").value; account = e.target.dataset.account; $("message").textContent = "";
      open();
    });
    on("save", function () {
      document.querySelectorAll("[data-field]").forEach(function (e) {
        user[e.dataset.field] = e.type === "checkbox" ? e.checked : e.type === "number" ? parseInt(e.value, 10) : e.value;
      });
      delete user.Devices;
      act("UpdateUser", { dataUser: user }, "The user has been saved.");
    });
    on("send-token", function () { act("sendToken", {}, "A token has been sent."); });
    on("set-mip", function () {
      // The page method counts squares from 0.
      act("PINgridUpdateMIP", { mip: $("mip").value }, "The pattern has been set.");
    });
    on("set-codeword", function () { act("PINphraseResetCodeword", { codeword: $("codeword").value }, "The codeword has been reset."); });
    on("pinphrase-token", function () {
      call("Default.aspx", "GetPinPhraseToken", { domain: domain, account: account }).then(function (s) { $("challenge").value = s; }, failed);
    });
    on("set-pin", function () { act("PINpassUpdatePIN", { pin: $("pin").value }, "The PIN has been set."); });
    on("matrix-line", function () {
      // The server offers odd rows in odd minutes and even rows in even ones, by its own clock.
      call("Default.aspx", "GetServerTime").then(function (serverTime) {
        var minute = new Date(serverTime).getMinutes() % 2, line = parseInt($("line").value, 10) || 1;
        if (line % 2 !== minute) line += 1;
        $("line").value = line;
        return call("Default.aspx", "GenerateMatrixLine", { domain: domain, account: account, device: $("grid-device").value, line: line, clientServerTimeDiff: 0 });
      }).then(function (row) { $("line-value").value = "Row " + row.Item1 + ": " + row.Item2; }, failed);
    });
    on("add-device", function () {
      act("AddTokenDevice", { tokenID: $("device-id").value, enabled: $("device-enabled").checked, tokenType: $("device-type").value }, "The device has been added.");
    });
    $("devices").addEventListener("click", function (e) {
      var id = e.target.dataset.id;
      if (!id) return;
      if (e.target.type === "checkbox") act("EnableTokenDevice", { enabled: e.target.checked, tokenID: id }, "The device has been changed.");
      else act("DeleteTokenDevice", { tokenID: id }, "The device has been deleted.");
    });
    on("check-otc", function () { act("ValidateUser", { OTC: $("otc").value }, "The one-time code is right."); });
    on("change-password", function () { act("WindowsPasswordChange", { password: $("new-password").value }, "The password has been reset."); });
    $("new-password").addEventListener("change", function () {
      if (!settings.HasPsmLicence || !settings.EnablePasswordPolicy) return;
      call("Default.aspx", "CheckPasswordPolicy", { domain: domain, account: account, password: $("new-password").value, forceAllChecks: false }).then(function (r) {
        $("policy").innerHTML = Object.keys(r).filter(function (k) { return r[k] === false; })
          .map(function (k) { return "<li>Fails the rule " + text(k) + "</li>"; }).join("");
      }, failed);
    });
    on("logout", function () { call("Default.aspx", "Logout").then(function () { location.href = "Login.aspx"; }, failed); });
  }

  return { login: login, home: home };
})();
