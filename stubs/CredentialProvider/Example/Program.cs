// Stand-in for the Windows logon screen (LogonUI), doing its part for one credential provider and
// no more: creates the provider by type name from an assembly, sets the usage scenario and the
// user array, advises, enumerates the fields and tiles, types the given values into the chosen tile,
// connects it when it is connectable, calls GetSerialization and prints what comes back, with the
// serialized KERB_INTERACTIVE_UNLOCK_LOGON unpacked.
//
//   mono CredentialProviderExample.exe ASSEMBLY TYPE [--scenario logon|unlock|changepassword|credui]
//        [--flags N] [--user SID=DOMAIN\name]... [--tile N] [FIELD_ID=VALUE]...
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.PropertyKeys;

namespace Fenrirex.WDA.CredentialProvider.Example
{
    /// <summary>
    /// Drives one credential provider from the command line the way LogonUI would, in this order:
    /// usage scenario, user array, Advise, field descriptors, tiles, selection, typed values,
    /// Connect and GetSerialization. Unlike LogonUI, it has no window, makes a single pass and ends
    /// once it has printed the unpacked serialization.
    /// </summary>
    public static class Program
    {
        private const uint CREDUIWIN_PACK_32_WOW = 0x10000000;

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine(@"usage: CredentialProviderExample ASSEMBLY TYPE [--scenario logon|unlock|changepassword|credui] [--flags N] [--user SID=DOMAIN\name]... [--tile N] [FIELD_ID=VALUE]...");
                return 2;
            }

            var scenario = _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON;
            uint flags = 0;
            int? tile = null;
            var users = new List<HostUser>();
            var values = new List<KeyValuePair<uint, string>>();
            for (var i = 2; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--scenario":
                        scenario = ParseScenario(args[++i]);
                        break;
                    case "--flags":
                        var number = args[++i];
                        flags = number.StartsWith("0x") ? Convert.ToUInt32(number, 16) : uint.Parse(number);
                        break;
                    case "--tile":
                        tile = int.Parse(args[++i]);
                        break;
                    case "--user":
                        var user = args[++i].Split(new[] { '=' }, 2);
                        users.Add(new HostUser(user[0], user.Length > 1 ? user[1] : ""));
                        break;
                    default:
                        var field = args[i].Split(new[] { '=' }, 2);
                        values.Add(new KeyValuePair<uint, string>(uint.Parse(field[0]), field.Length > 1 ? field[1] : ""));
                        break;
                }
            }

            var type = Assembly.LoadFrom(args[0]).GetType(args[1], true);
            var provider = (ICredentialProvider)Activator.CreateInstance(type);
            Console.WriteLine($"provider: {type.FullName}");

            var hr = provider.SetUsageScenario(scenario, flags);
            Console.WriteLine($"SetUsageScenario({scenario}, 0x{flags:X}): {Hr(hr)}");
            if (hr != HRESULT.S_OK)
            {
                Console.WriteLine("The provider takes no part in this scenario.");
                return 1;
            }

            if (provider is ICredentialProviderSetUserArray setUserArray)
                Console.WriteLine($"SetUserArray({users.Count} users): {Hr(setUserArray.SetUserArray(new HostUserArray(users)))}");

            var events = new HostEvents();
            Console.WriteLine($"Advise: {Hr(provider.Advise(events, 1))}");

            hr = provider.GetCredentialCount(out var count, out var defaultTile, out var autoLogon);
            Console.WriteLine($"GetCredentialCount: {Hr(hr)} count={count} default={defaultTile} autoLogonWithDefault={autoLogon}");

            provider.GetFieldDescriptorCount(out var fieldCount);
            var fieldTypes = new _CREDENTIAL_PROVIDER_FIELD_TYPE[fieldCount];
            for (uint i = 0; i < fieldCount; i++)
            {
                var descriptor = GetFieldDescriptor(provider, i);
                fieldTypes[i] = descriptor.cpft;
                var options = "";
                if (provider is ICredentialProviderCredentialWithFieldOptions withOptions && withOptions.GetFieldOptions(i, out var fieldOptions) == HRESULT.S_OK)
                    options = $" options={fieldOptions}";
                Console.WriteLine($"field {descriptor.dwFieldID}: {descriptor.cpft} \"{descriptor.pszLabel}\" {descriptor.guidFieldType}{options}");
            }

            if (count == 0)
            {
                Console.WriteLine("No tiles.");
                return 1;
            }

            ICredentialProviderCredential chosen = null;
            for (uint i = 0; i < count; i++)
            {
                hr = provider.GetCredentialAt(i, out var credential);
                var sid = "";
                if (credential is ICredentialProviderCredential2 credential2)
                    credential2.GetUserSid(out sid);
                Console.WriteLine($"tile {i}: {Hr(hr)} sid={sid}");
                if (i == (tile ?? (int)defaultTile))
                    chosen = credential;
            }

            if (chosen == null)
            {
                Console.WriteLine($"No tile {tile ?? (int)defaultTile}.");
                return 1;
            }

            Console.WriteLine($"tile {tile ?? (int)defaultTile} selected");
            chosen.Advise(events);
            chosen.SetSelected(out autoLogon);
            Console.WriteLine($"SetSelected: autoLogon={autoLogon}");
            for (uint i = 0; i < fieldCount; i++)
            {
                // As through COM, an exception from the tile is a failed call, and the screen goes on.
                try
                {
                    chosen.GetFieldState(i, out var state, out var interactiveState);
                    Console.WriteLine($"  field {i}: {state} {interactiveState}{DescribeValue(chosen, i, fieldTypes[i])}");
                }
                catch (Exception e)
                {
                    Console.WriteLine($"  field {i}: {e.GetType().Name}: {e.Message}");
                }
            }

            // What the user enters: text into edit fields, an item's index into a combo box, 0 or 1 into a checkbox.
            foreach (var value in values)
            {
                var fieldType = value.Key < fieldCount ? fieldTypes[value.Key] : _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_INVALID;
                if (fieldType == _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMBOBOX)
                    Console.WriteLine($"SetComboBoxSelectedValue({value.Key}): {Hr(chosen.SetComboBoxSelectedValue(value.Key, uint.Parse(value.Value)))}");
                else if (fieldType == _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_CHECKBOX)
                    Console.WriteLine($"SetCheckboxValue({value.Key}): {Hr(chosen.SetCheckboxValue(value.Key, int.Parse(value.Value)))}");
                else
                    Console.WriteLine($"SetStringValue({value.Key}): {Hr(chosen.SetStringValue(value.Key, value.Value))}");
            }

            if (chosen is IConnectableCredentialProviderCredential connectable)
                Console.WriteLine($"Connect: {Hr(connectable.Connect(new HostQueryContinue()))}");

            // LogonUI passes a returned serialization on for logon and then gives the tile the
            // outcome through ReportResult. This host only prints the serialization. It never
            // calls ReportResult, SetDeselected or UnAdvise, and it calls GetSerialization whether
            // or not SetSelected asked for auto-logon.
            hr = chosen.GetSerialization(out var response, out var serialization, out var statusText, out var statusIcon);
            Console.WriteLine($"GetSerialization: {Hr(hr)} {response} {statusIcon} \"{statusText}\"");
            if (serialization.cbSerialization > 0 && serialization.rgbSerialization != IntPtr.Zero)
            {
                var bytes = new byte[serialization.cbSerialization];
                Marshal.Copy(serialization.rgbSerialization, bytes, 0, bytes.Length);
                var pointerSize = scenario == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI && (flags & CREDUIWIN_PACK_32_WOW) != 0 ? 4 : IntPtr.Size;
                var logon = UnpackUnlockLogon(bytes, pointerSize);
                Console.WriteLine($"serialization: package={serialization.ulAuthenticationPackage} provider={serialization.clsidCredentialProvider} bytes={serialization.cbSerialization}");
                Console.WriteLine($"  MessageType={logon[0]} LogonDomainName=\"{logon[1]}\" UserName=\"{logon[2]}\" Password=\"{logon[3]}\"");
            }

            return 0;
        }

        /// <summary>
        /// What the screen shows in a field of the selected tile.
        /// </summary>
        private static string DescribeValue(ICredentialProviderCredential credential, uint field, _CREDENTIAL_PROVIDER_FIELD_TYPE type)
        {
            switch (type)
            {
                case _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE:
                    credential.GetBitmapValue(field, out var bitmap);
                    return bitmap == IntPtr.Zero ? " (no bitmap)" : " (bitmap)";
                case _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON:
                    credential.GetSubmitButtonValue(field, out var adjacentTo);
                    return $" beside field {adjacentTo}";
                case _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_CHECKBOX:
                    credential.GetCheckboxValue(field, out var isChecked, out var label);
                    return $" [{(isChecked != 0 ? "x" : " ")}] \"{label}\"";
                case _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMBOBOX:
                    credential.GetComboBoxValueCount(field, out var count, out var selected);
                    var items = new List<string>();
                    for (uint item = 0; item < count; item++)
                    {
                        credential.GetComboBoxValueAt(field, item, out var text);
                        items.Add($"{item}:\"{text}\"");
                    }
                    return $" selected {selected} of {string.Join(" ", items)}";
                default:
                    credential.GetStringValue(field, out var value);
                    return $" \"{value}\"";
            }
        }

        /// <summary>
        /// Reads a packed KERB_INTERACTIVE_UNLOCK_LOGON: the message type, then three UNICODE_STRINGs
        /// (byte length, maximum length, offset of the characters from the start of the bytes), each
        /// two pointers wide after a first field padded to one pointer. Returns the message type
        /// number, domain, user name and password.
        /// </summary>
        public static string[] UnpackUnlockLogon(byte[] bytes, int pointerSize)
        {
            var result = new string[4];
            result[0] = BitConverter.ToInt32(bytes, 0).ToString();
            for (var i = 0; i < 3; i++)
            {
                var at = pointerSize + i * 2 * pointerSize;
                int length = BitConverter.ToUInt16(bytes, at);
                var offset = pointerSize == 8 ? (int)BitConverter.ToInt64(bytes, at + pointerSize) : BitConverter.ToInt32(bytes, at + pointerSize);
                result[i + 1] = Encoding.Unicode.GetString(bytes, offset, length);
            }
            return result;
        }

        private static _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR GetFieldDescriptor(ICredentialProvider provider, uint index)
        {
            var slot = Marshal.AllocHGlobal(IntPtr.Size);
            try
            {
                var hr = provider.GetFieldDescriptorAt(index, slot);
                if (hr != HRESULT.S_OK)
                    throw new InvalidOperationException($"GetFieldDescriptorAt({index}): {Hr(hr)}");
                // The descriptor stays allocated, as this short run ends soon.
                return Marshal.PtrToStructure<_CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR>(Marshal.ReadIntPtr(slot));
            }
            finally
            {
                Marshal.FreeHGlobal(slot);
            }
        }

        private static _CREDENTIAL_PROVIDER_USAGE_SCENARIO ParseScenario(string name)
        {
            switch (name)
            {
                case "logon": return _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON;
                case "unlock": return _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION;
                case "changepassword": return _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD;
                case "credui": return _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI;
                default: throw new ArgumentException($"unknown scenario {name}");
            }
        }

        private static string Hr(int hr)
        {
            switch (hr)
            {
                case HRESULT.S_OK: return "S_OK";
                case HRESULT.S_FALSE: return "S_FALSE";
                case HRESULT.E_NOTIMPL: return "E_NOTIMPL";
                case HRESULT.E_FAIL: return "E_FAIL";
                case HRESULT.E_INVALIDARG: return "E_INVALIDARG";
                default: return $"0x{hr:X8}";
            }
        }
    }

    /// <summary>
    /// A user of the logon screen: its SID and qualified user name.
    /// </summary>
    public class HostUser : ICredentialProviderUser
    {
        private readonly string _sid;
        private readonly string _qualifiedUserName;

        public HostUser(string sid, string qualifiedUserName)
        {
            _sid = sid;
            _qualifiedUserName = qualifiedUserName;
        }

        public int GetSid(ref string sid)
        {
            sid = _sid;
            return HRESULT.S_OK;
        }

        /// <summary>
        /// The users are the password provider's, as on Windows.
        /// </summary>
        public int GetProviderID(ref Guid providerID)
        {
            providerID = new Guid("60b78e88-ead8-445c-9cfd-0b87f74ea6cd");
            return HRESULT.S_OK;
        }

        public int GetStringValue(ref _tagpropertykey key, ref string stringValue)
        {
            // Windows users answer several identity property keys. This host answers only the
            // qualified user name and gives E_INVALIDARG for every other key.
            if (key.fmtid != Identity.QualifiedUserName.FormatId || key.pid != Identity.QualifiedUserName.PropertyId)
                return HRESULT.E_INVALIDARG;
            stringValue = _qualifiedUserName;
            return HRESULT.S_OK;
        }
    }

    public class HostUserArray : ICredentialProviderUserArray
    {
        private readonly List<HostUser> _users;

        public HostUserArray(List<HostUser> users)
        {
            _users = users;
        }

        public int GetAccountOptions(ref CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS credentialProviderAccountOptions)
        {
            // Always CPAO_NONE here. Windows reports through this whether the screen wants an
            // empty local or connected tile.
            credentialProviderAccountOptions = CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS.CPAO_NONE;
            return HRESULT.S_OK;
        }

        public int GetCount(out uint userCount)
        {
            userCount = (uint)_users.Count;
            return HRESULT.S_OK;
        }

        public int GetAt(uint userIndex, ref ICredentialProviderUser user)
        {
            if (userIndex >= _users.Count)
                return HRESULT.E_INVALIDARG;
            user = _users[(int)userIndex];
            return HRESULT.S_OK;
        }
    }

    /// <summary>
    /// Prints what the provider and its tile ask of the logon screen. There is no window here.
    /// </summary>
    public class HostEvents : ICredentialProviderEvents, ICredentialProviderCredentialEvents2
    {
        public int CredentialsChanged(ulong upAdviseContext) => Print($"CredentialsChanged({upAdviseContext})");

        public int SetFieldState(ICredentialProviderCredential pcpc, uint dwFieldID, _CREDENTIAL_PROVIDER_FIELD_STATE cpfs) => Print($"SetFieldState({dwFieldID}, {cpfs})");

        public int SetFieldInteractiveState(ICredentialProviderCredential pcpc, uint dwFieldID, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE cpfis) => Print($"SetFieldInteractiveState({dwFieldID}, {cpfis})");

        public int SetFieldString(ICredentialProviderCredential pcpc, uint dwFieldID, string psz) => Print($"SetFieldString({dwFieldID}, \"{psz}\")");

        public int SetFieldBitmap(ICredentialProviderCredential pcpc, uint dwFieldID, IntPtr hbmp) => Print($"SetFieldBitmap({dwFieldID})");

        public int SetFieldSubmitButton(ICredentialProviderCredential pcpc, uint dwFieldID, uint dwAdjacentTo) => Print($"SetFieldSubmitButton({dwFieldID}, {dwAdjacentTo})");

        public int OnCreatingWindow(out IntPtr phwndOwner)
        {
            // LogonUI hands over the window its UI runs in, but this host has none and gives a
            // null handle, so provider dialogs get no owner.
            phwndOwner = IntPtr.Zero;
            return Print("OnCreatingWindow");
        }

        public int BeginFieldUpdates() => Print("BeginFieldUpdates");

        public int EndFieldUpdates() => Print("EndFieldUpdates");

        public int SetFieldOptions(ICredentialProviderCredential credential, uint fieldID, CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS options) => Print($"SetFieldOptions({fieldID}, {options})");

        private static int Print(string call)
        {
            Console.WriteLine($"  event: {call}");
            return HRESULT.S_OK;
        }
    }

    /// <summary>
    /// Prints the status a connecting tile reports; the user never cancels here.
    /// </summary>
    public class HostQueryContinue : IQueryContinueWithStatus
    {
        public int QueryContinue() => HRESULT.S_OK;

        public int SetStatusMessage(string psz)
        {
            Console.WriteLine($"  status: {psz}");
            return HRESULT.S_OK;
        }
    }
}
