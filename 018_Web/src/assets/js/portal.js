// The portal pages' script: it calls the pages' page methods (POST Page.aspx/Method with the
// arguments as JSON; the answer is {"d": result}, an error {"Message": ...}) and shows the answers.
var portal = (function () {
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
  function text(s) { var e = document.createElement("span"); e.textContent = s; return e.innerHTML; }
  function on(id, f) { $(id).addEventListener("click", f); }

  function login() {
    var user = new URLSearchParams(location.search), alternate = user.has("al");
    if (alternate) $("username").value = user.get("u") || "";
    call("Login.aspx", "GetLoginSettings", { isAlternate: alternate }).then(function (s) {
      $("reset").hidden = !s.PasswordResetOption;
    });
    $("username").addEventListener("change", function () {
      var name = $("username").value, q = "&accountName=" + encodeURIComponent(name);
      if (!name || alternate) return;
      call("Login.aspx", "GetTechnologies", { username: name }).then(function (t) {
        var html = "";
        if (t.PinGridEnabled && !t.PinGridRequire2FA) html += '<p><img alt="PINgrid" src="GetToken.ashx?type=pingrid' + q + '"></p>';
        $("challenge").innerHTML = html;
        if (t.PinPhraseEnabled && !t.PinPhraseRequire2FA)
          fetch("GetToken.ashx?type=pinphrase" + q).then(function (r) { return r.text(); })
            .then(function (s) { $("challenge").insertAdjacentHTML("beforeend", "<p>" + text(s) + "</p>"); });
        $("alternate").hidden = !t.EnableAlternateLogin;
        $("alternate").href = "Login.aspx?al=1&u=" + encodeURIComponent(name);
      });
    });
  }

  function reset() {
    call("Reset.aspx", "GetLoginSettings").then(function (s) {
      // The reset options are flags: SMS 1, e-mail 2.
      $("type-select").options[0].disabled = !(s.PasswordResetOption & 1);
      $("type-select").options[1].disabled = !(s.PasswordResetOption & 2);
      if ($("type-select").selectedOptions[0].disabled) $("type-select").selectedIndex = 1;
    });
  }

  function home() {
    function done(message) { return function () { $("message").textContent = message; show(); }; }
    function failed(e) { $("message").textContent = e.message; }
    function update(method, args, message) { call("Default.aspx", method, args).then(done(message), failed); }
    function show() {
      call("Default.aspx", "GetDisplaySettings").then(function (s) {
        $("name").textContent = [s.FirstName, s.LastName].join(" ").trim() || s.AccountName;
        $("must-change").hidden = !s.MustChangePassCode;
        document.querySelectorAll("[data-show]").forEach(function (e) { e.hidden = !s[e.dataset.show]; });
        $("mobile").value = s.MobileNumber || "";
        $("questions").innerHTML = s.QuestionsAnswers.map(function (q) {
          return '<p><label>' + text(q.Question) + ' <input class="answer" value="' + text(q.Answer || "") + '"></label></p>';
        }).join("");
        $("device-type").innerHTML = s.TokenTypes.map(function (t) {
          return '<option value="' + text(t.Item2) + '">' + text(t.Item1) + "</option>";
        }).join("");
        $("devices").innerHTML = s.Devices.map(function (d) {
          return '<tr><td><input type="checkbox" data-id="' + text(d.TokenID) + '"' + (d.Enabled ? " checked" : "") + "></td><td>" +
            text(d.TokenType || "") + "</td><td>" + text(d.TokenID) + '</td><td><button type="button" data-id="' + text(d.TokenID) + '">Delete</button></td></tr>';
        }).join("");
        if (s.ShowUpdateWindowsPassword && s.EnablePasswordPolicy) call("Default.aspx", "GetPasswordPolicy").then(function (p) {
          $("policy-rules").textContent = "The password policy asks for " + ["MinLength", "MaxLength", "MinLowerCaseChars", "MinUpperCaseChars", "MinNumericChars", "MinSpecialChars"]
            .filter(function (k) { return p[k]; }).map(function (k) { return k + " " + p[k]; }).join(", ") + ".";
        });
      }, failed);
    }
    on("update-pin", function () { update("PINpassUpdatePIN", { pin: $("pin").value }, "Your PIN has been changed."); });
    on("update-mip", function () { update("PINgridUpdateMIP", { mip: $("mip").value }, "Your pattern has been changed."); });
    on("update-answers", function () {
      var answers = Array.prototype.map.call(document.querySelectorAll(".answer"), function (e) { return e.value; });
      update("UpdatePINphraseAnswers", { answers: answers }, "Your answers have been changed.");
    });
    on("update-mobile", function () { update("UpdateMobileNumber", { number: $("mobile").value }, "Your mobile number has been changed."); });
    on("change-password", function () { update("WindowsPasswordChange", { password: $("new-password").value }, "Your password has been changed."); });
    on("unlock", function () { update("WindowsAccountUnlock", {}, "Your account has been unlocked."); });
    on("add-device", function () {
      update("AddTokenDevice", { isEnabled: $("device-enabled").checked, tokenType: $("device-type").value, tokenID: $("device-id").value }, "The device has been added.");
    });
    $("devices").addEventListener("click", function (e) {
      var id = e.target.dataset.id;
      if (!id) return;
      if (e.target.type === "checkbox") update("EnableTokenDevice", { enabled: e.target.checked, tokenID: id }, "The device has been changed.");
      else update("DeleteTokenDevice", { tokenID: id }, "The device has been deleted.");
    });
    $("new-password").addEventListener("change", function () {
      call("Default.aspx", "CheckPasswordPolicy", { password: $("new-password").value, forceAllChecks: false }).then(function (r) {
        $("policy").innerHTML = Object.keys(r).filter(function (k) { return r[k] === false; })
          .map(function (k) { return "<li>Fails the rule " + text(k) + "</li>"; }).join("");
      }, failed);
    });
    on("logout", function () { call("Default.aspx", "Logout").then(function () { location.href = "Login.aspx"; }, failed); });
    show();
  }

  return { login: login, reset: reset, home: home };
})();
