/*
 * Shared helpers for the FIDO credential provider: a log for the whole process, a factory for the
 * named-pipe client to the agent service, XML serialisation of byte arrays, and extensions for
 * strings and SecureString. SendCredUIRequest builds a CredentialsMessage from the logon form data
 * and sends it over a new pipe client, which is disposed when the call returns. SendCredUIRequest,
 * AppendChars and IsNumeric write to Log, so it must be set before they run; the static
 * constructor sets it on first use of the class.
 */
using System;
using System.IO;
using System.Security;
using System.Text;
using System.Xml.Serialization;
using Fenrirex.Core;
using Fenrirex.WDA.FidoCredentialProvider.Models;
using Fenrirex.WDA.FidoCredentialProvider.Views;
using ServiceWire.NamedPipes;

namespace Fenrirex.WDA.FidoCredentialProvider
{
    internal static class Common
    {
        public const string SecurityKeyProviderComGuid = "00005c42-0000-0000-a080-00005a0a0000";
        public const string WindowsPasswordProviderComGuid = "60b78e88-ead8-445c-9cfd-0b87f74ea6cd";

        public const string FidoProviderEventlogName = @"Fido Credential Provider";
        /// <summary>
        /// Used by the other classes as Common.Log. InitialiseLog fills it only while it is null,
        /// so repeated calls keep the first Logfile.
        /// </summary>
        public static Logfile Log;

        /// <summary>
        /// Runs before the first access to any static field or method of Common, so Log is set
        /// before provider code logs through it.
        /// </summary>
        static Common()
        {
            InitialiseLog();
        }

        public static void InitialiseLog()
        {
            if (Log == null)
            {
                Log = Singleton.Instance().GetLogfile("FidoCredentialProvider-{0}", false);
            }
        }
        
        /// <summary>
        /// The client of the agent service's FIDO2 pipe (008).
        /// </summary>
        public static NpClient<IWindowsServiceFido2Channel> GetFido2NamedPipeClient()
        {
            return Fenrirex.WDA.Common.GetFido2NamedPipeClient();
        }

        /// <summary>
        /// The bytes as the XML text of a T, the form the service reads them in: for a string,
        /// their base64 text.
        /// </summary>
        public static string BytesToXml<T>(byte[] bytes)
        {
            // A string T gets base64 text, so a string-typed reader gets the bytes back. Any other
            // T serialises the byte[] itself, which XmlSerializer also writes as base64, inside a
            // base64Binary root element.
            object value = typeof(T) == typeof(string) ? Convert.ToBase64String(bytes) : bytes;
            using var writer = new StringWriter();
            // The serializer is built for the runtime type, so it is either string or byte[].
            new XmlSerializer(value.GetType()).Serialize(writer, value);
            return writer.ToString();
        }

        /// <summary>
        /// Sends a CredUI request to the agent service: a security-key logon goes to
        /// VerifyWithSymmetricKey, with the PIN only where usePin asks for it.
        /// </summary>
        public static SKLogonResult SendCredUIRequest(ServiceReference reference, object parameters, DeviceType deviceType, SksLogonFormData data)
        {
            Log.AddHeader1("SendCredUIRequest");
            Log.AddText($"reference: {reference}, deviceType: {deviceType}, username: {data.UsernameField}", true, "SendCredUIRequest");
            // The using declaration disposes the client when the method returns, after the proxy
            // call has completed, so each request opens and closes its own connection.
            using var client = GetFido2NamedPipeClient();
            var message = new Fenrirex.WDA.Models.CredentialsMessage(ProviderType.SecurityKey, data.UsernameField, data.CredentialId, data.Password, data.usePin ? data.pinCredential : null, ActionType.Logon);
            return client.Proxy.VerifyWithSymmetricKey(message);
        }

        /// <summary>
        /// Appends each char in array order and leaves the source array unchanged.
        /// </summary>
        public static void AppendChars(this SecureString src, char[] chars)
        {
            Log.AddHeader1("AppendChars");
            foreach (var c in chars)
            {
                src.AppendChar(c);
            }
        }

        public static bool IsNumeric(this string value1)
        {
            Log.AddHeader1("IsNumeric");
            // Null and empty strings are rejected before encoding.
            if (value1 == null || value1.Length == 0)
            {
                return false;
            }

            // Checks UTF-8 bytes, not chars: any non-ASCII character encodes to bytes of 0x80 or
            // more and fails. Only '0' to '9' pass, so "123" is true and "12a" stops at 'a' and
            // returns false.
            var bytes = Encoding.UTF8.GetBytes(value1);
            foreach (var c in bytes)
            {
                if (c < '0' || c > '9')
                {
                    return false;
                }
            }
            return true;
        }
    }
}
