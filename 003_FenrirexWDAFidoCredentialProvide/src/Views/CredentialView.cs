using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.Views.Fields;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// Base for a tile layout (the MFA provider's CredentialView, for this provider): the field
    /// table that AddFields builds, whose ids follow the order of the AddField calls, and the
    /// credentials CreateCredential makes for it. A field's display group decides on which tiles
    /// it shows.
    /// </summary>
    public abstract class CredentialView
    {
        public const string CPFG_LOGON_PASSWORD_GUID = "60624cfa-a477-47b1-8a8e-3a4a19981827";
        public const string CPFG_CREDENTIAL_PROVIDER_LOGO = "2d837775-f6cd-464e-a745-482fd0b47493";
        public const string CPFG_CREDENTIAL_PROVIDER_LABEL = "286bbff3-bad4-438f-b007-79b7267c3d48";

        private readonly List<CredentialField> _fields = new List<CredentialField>();

        public CredentialProvider Provider { get; private set; }
        /// <summary>
        /// Sids and Usernames are parallel lists.
        /// </summary>
        public List<string> Sids { get; set; }
        public List<string> Usernames { get; set; }
        public bool Active { get; private set; }
        public int DescriptorCount => _fields.Count;
        /// <summary>
        /// One credential per SID unless the view says otherwise.
        /// </summary>
        public virtual int CredentialCount { get; set; }
        public int DefaultCredential { get; set; }

        public CredentialView(CredentialProvider provider, bool active, List<string> sids, List<string> usernames)
        {
            Common.Log.AddHeader1("CredentialView Constructor");
            Common.Log.AddText($"Got active: {active}, sid count: {sids.Count}, username count: {usernames.Count}", true, ".ctor");

            Provider = provider;
            Active = active;
            Sids = sids;
            Usernames = usernames;
            CredentialCount = sids.Count;
        }

        public CredentialView(CredentialProvider provider, List<string> sids, List<string> usernames) : this(provider, true, sids, usernames)
        {
        }

        public abstract void AddFields();

        public abstract ICredentialProviderCredential CreateCredential(int dwIndex);

        public virtual void UnAdvise()
        {
        }

        /// <summary>
        /// Only an active view takes fields. Edit and password fields are kept as the field types
        /// their views read them by.
        /// </summary>
        public virtual void AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE cpft, string pszLabel,
            _CREDENTIAL_PROVIDER_FIELD_STATE state, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE interactiveState, string displayGroup = null, string name = null, string forField = null,
            object defaultValue = null, List<string> values = null, Guid guidFieldType = new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS options = CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE)
        {
            if (!Active)
            {
                throw new NotSupportedException();
            }

            var field = cpft switch
            {
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT => new TextboxField(),
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT => new PasswordField(),
                _ => new CredentialField()
            };
            field.State = state;
            field.InteractiveState = interactiveState;
            field.Value = defaultValue;
            field.Values = values;
            field.DisplayGroup = displayGroup;
            field.FieldName = name;
            field.ForField = forField;
            field.Options = options;
            field.Descriptor = new _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR()
            {
                dwFieldID = (uint)_fields.Count,
                cpft = cpft,
                pszLabel = pszLabel,
                guidFieldType = guidFieldType
            };

            _fields.Add(field);
        }

        public List<CredentialField> GetFields()
        {
            return _fields;
        }

        /// <summary>
        /// Writes the address of a newly allocated copy of the descriptor into the slot at ppcpfd;
        /// false when dwIndex is past the last field.
        /// </summary>
        public virtual bool GetField(int dwIndex, [Out] IntPtr ppcpfd)
        {
            if (dwIndex >= _fields.Count)
            {
                return false;
            }

            var descriptor = Marshal.AllocCoTaskMem(Marshal.SizeOf(_fields[dwIndex].Descriptor));
            Marshal.StructureToPtr(_fields[dwIndex].Descriptor, descriptor, false);
            Marshal.WriteIntPtr(ppcpfd, descriptor);
            return true;
        }

        /// <summary>
        /// The field of that name, as the type a view reads it by, or null.
        /// </summary>
        public T GetField<T>(string name) where T : CredentialField
        {
            return _fields.FirstOrDefault(field => field.FieldName == name) as T;
        }

        /// <summary>
        /// The id of the first field with that name, or -1.
        /// </summary>
        public virtual int GetFieldIndex(string name)
        {
            return _fields.FindIndex(field => field.FieldName == name);
        }

        public virtual CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS GetFieldOptions(int dwFieldId)
        {
            return _fields[dwFieldId].Options;
        }

        /// <summary>
        /// A field of a group that is not shown is hidden; the focus field is focused.
        /// </summary>
        public void GetFieldState(int dwFieldId, List<string> displayGroups, string focusField,
            out _CREDENTIAL_PROVIDER_FIELD_STATE pcpfs,
            out _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE pcpfis)
        {
            var field = _fields[dwFieldId];
            pcpfs = field.DisplayGroup == null || displayGroups?.Contains(field.DisplayGroup) == true ?
                field.State : _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN;
            pcpfis = !string.IsNullOrEmpty(focusField) && field.FieldName == focusField ?
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED : field.InteractiveState;
        }

        public string GetStringValue(int dwFieldId)
        {
            return (string)_fields[dwFieldId].Value;
        }

        public int GetValue(int dwFieldId)
        {
            return (int)_fields[dwFieldId].Value;
        }

        public string GetLabel(int dwFieldId)
        {
            return _fields[dwFieldId].Descriptor.pszLabel;
        }

        public string GetForField(int dwFieldId)
        {
            return _fields[dwFieldId].ForField;
        }

        public uint GetComboBoxValueCount(int dwFieldId)
        {
            return (uint)_fields[dwFieldId].Values.Count;
        }

        public string GetComboBoxValueAt(int dwFieldId, int dwItem)
        {
            return _fields[dwFieldId].Values[dwItem];
        }

        /// <summary>
        /// Steps of a view that runs a logon itself rather than through its credentials.
        /// </summary>
        public virtual void PrepareLogon(_CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario)
        {
        }

        public virtual void Logon()
        {
        }

        public virtual void PrepareCredUI()
        {
        }

        public virtual void CredUI()
        {
        }
    }
}
