// Stand-in for the Yubico validation client library (YubicoDotNetClient): only the members the
// project calls. It asks a validation server, at the URL in the environment variable
// FENRIREX_YUBICO_URL (default http://127.0.0.1:8089/wsapi/2.0/verify), whether an OTP is valid,
// in the validation protocol's plain form: GET ?id=&otp=&nonce=[&h=], answered by key=value lines.
// Where the API key is base64, requests and answers are signed with HMAC-SHA1 under it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace YubicoDotNetClient
{
    public enum YubicoResponseStatus
    {
        Empty, Ok, BadOtp, ReplayedOtp, BadSignature, MissingParameter, NoSuchClient,
        OperationNotAllowed, BackendError, NotEnoughAnswers, ReplayedRequest
    }

    public interface IYubicoResponse
    {
        YubicoResponseStatus Status { get; }
        string Otp { get; }
        string Nonce { get; }
    }

    public class YubicoValidationFailure : Exception
    {
        public YubicoValidationFailure(string message) : base(message) { }
    }

    public class YubicoClient
    {
        private static readonly HttpClient Http = new HttpClient();
        private readonly string _clientId;
        private readonly byte[] _key;

        public YubicoClient(string clientId, string apiKey)
        {
            _clientId = clientId;
            try { _key = string.IsNullOrEmpty(apiKey) ? null : Convert.FromBase64String(apiKey); }
            catch (FormatException) { _key = null; }
        }

        public async Task<IYubicoResponse> VerifyAsync(string otp)
        {
            // This asks one server, the one in FENRIREX_YUBICO_URL or the local default, whereas
            // the real client by default asks Yubico's several public validation servers at once
            // and takes the first answer.
            string url = Environment.GetEnvironmentVariable("FENRIREX_YUBICO_URL");
            if (string.IsNullOrEmpty(url)) url = "http://127.0.0.1:8089/wsapi/2.0/verify";
            string nonce = Guid.NewGuid().ToString("N");
            var query = new SortedDictionary<string, string>(StringComparer.Ordinal) { ["id"] = _clientId, ["nonce"] = nonce, ["otp"] = otp };
            string text = Join(query);
            if (_key != null) text += "&h=" + Uri.EscapeDataString(Sign(text));

            string body = await Http.GetStringAsync(url + "?" + text).ConfigureAwait(false);
            var values = body.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(line => line.Split(new[] { '=' }, 2)).Where(pair => pair.Length == 2)
                .ToDictionary(pair => pair[0].Trim(), pair => pair[1].Trim());

            if (!values.TryGetValue("status", out string status)) throw new YubicoValidationFailure("The answer has no status.");
            var response = new Response(ParseStatus(status), values.TryGetValue("otp", out string o) ? o : null, values.TryGetValue("nonce", out string n) ? n : null);
            if (response.Status == YubicoResponseStatus.Ok && (response.Otp != otp || response.Nonce != nonce))
                throw new YubicoValidationFailure("The answer is not for this OTP and nonce.");
            if (_key != null)
            {
                var signed = new SortedDictionary<string, string>(values.Where(v => v.Key != "h").ToDictionary(v => v.Key, v => v.Value), StringComparer.Ordinal);
                if (!values.TryGetValue("h", out string h) || h != Sign(Join(signed)))
                    throw new YubicoValidationFailure("The answer's signature is wrong.");
            }
            return response;
        }

        private static string Join(IDictionary<string, string> values) =>
            string.Join("&", values.Select(v => v.Key + "=" + v.Value));

        private string Sign(string text)
        {
            using (var hmac = new HMACSHA1(_key))
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)));
        }

        private static YubicoResponseStatus ParseStatus(string status) =>
            Enum.TryParse(status.Replace("_", ""), true, out YubicoResponseStatus parsed) ? parsed : YubicoResponseStatus.Empty;

        private class Response : IYubicoResponse
        {
            public Response(YubicoResponseStatus status, string otp, string nonce) { Status = status; Otp = otp; Nonce = nonce; }
            public YubicoResponseStatus Status { get; }
            public string Otp { get; }
            public string Nonce { get; }
        }
    }
}
