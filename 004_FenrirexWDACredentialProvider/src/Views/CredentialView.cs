/*
 * Base class for a logon tile's credential fields. Fields are added through AddField, which only
 * an active view allows. The shared methods here serve descriptor, value, label, combo-box and
 * state lookups by indexing one ordered field list, so a field's id is its position in that list.
 * The view also keeps the parallel SID and user-name lists it was built with. SetDefaultCredential
 * records the chosen entry in static properties shared by every view.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using static Fenrirex.WDA.CredentialProvider.PInvoke;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    public abstract class CredentialView
    {
        public CredentialProvider Provider { get; private set; }
        public const string CPFG_LOGON_PASSWORD_GUID = "60624cfa-a477-47b1-8a8e-3a4a19981827";
        public const string CPFG_CREDENTIAL_PROVIDER_LOGO = "2d837775-f6cd-464e-a745-482fd0b47493";
        public const string CPFG_CREDENTIAL_PROVIDER_LABEL = "286bbff3-bad4-438f-b007-79b7267c3d48";

        /// <summary>
        /// Field ids double as indexes into this list, because AddField stamps each new field with
        /// the list's count before appending it.
        /// </summary>
        private readonly List<CredentialField> _fields = new List<CredentialField>();
        public List<string> Sids { get; set; }
        public List<string> Usernames { get; set; }
        public bool Active { get; private set; }
        public int DescriptorCount
        {
            get
            {
                return _fields.Count;
            }
        }

        public virtual int CredentialCount { get; set; }
        /// <summary>
        /// These defaults are static, so the last successful SetDefaultCredential call on any view
        /// sets them for all views.
        /// </summary>
        public static int DefaultCredential { get; set; }
        public static string DefaultSid { get; private set; }
        public static string DefaultUserName { get; private set; }

        public CredentialView(CredentialProvider provider, bool active, List<string> sids, List<string>  usernames)
        {
            Common.Log.AddHeader1("CredentialView Constructor");
            // Null sid or user-name lists throw here, before any property is assigned.
            Common.Log.AddText($"Got active: {active}, sid count: {sids.Count}, username count: {usernames.Count}", true, ".ctor");

            Provider = provider;
            Active = active;
            Sids = sids;
            Usernames = usernames;
            // The credential count starts as one per SID; the property is virtual and settable, so
            // this is only its starting value.
            CredentialCount = sids.Count;

        }

        public abstract ICredentialProviderCredential CreateCredential(int dwIndex);

        public List<CredentialField> GetFields()
        {
            return _fields;
        }

        public virtual void UnAdvise()
        {

        }

        public abstract void AddFields();
        public virtual void AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE cpft, string pszLabel,
            _CREDENTIAL_PROVIDER_FIELD_STATE state, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE interactiveState, string displayGroup=null, string name=null, string forField = null,
            object defaultValue = null, List<string> values = null, Guid guidFieldType = new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS options = CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE)
        {
            // Only an active view may add fields; an inactive one throws NotSupportedException.
            if (!Active)
            {
                throw new NotSupportedException();
            }

            // For a view that already has three fields, the new one gets dwFieldID 3, matching the
            // index it takes in the list.
            var field = new CredentialField()
            {
                State = state,
                InteractiveState = interactiveState,
                Value = defaultValue,
                Values = values,
                DisplayGroup = displayGroup,
                FieldName = name,
                ForField = forField,
                Descriptor = new _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR()
                {
                    dwFieldID = (uint)_fields.Count,
                    cpft = cpft,
                    pszLabel = pszLabel,
                    guidFieldType = guidFieldType
                },
                Options = options
            };

            _fields.Add(field);
        }

        public virtual bool GetField(
            int dwIndex,
            [Out] nint ppcpfd)
        {
            Common.Log.AddHeader1("GetField");
            Common.Log.AddText($"dwIndex: {dwIndex}; descriptors: {_fields.Count}", true, "GetField");
            // Ids past the end report false instead of throwing; a negative id still throws from
            // the list indexer.
            if (dwIndex >= _fields.Count)
            {
                return false;
            }

            CredentialField field = _fields[dwIndex];
            // The descriptor copy lives in COM task memory that this method does not free. Only
            // its address is written to the location ppcpfd points at, so whoever reads that
            // pointer owns the block.
            IntPtr intPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(field.Descriptor));
            Marshal.StructureToPtr(field.Descriptor, intPtr, false);
            Marshal.StructureToPtr(intPtr, ppcpfd, false);
            return true;
        }

        public virtual int GetFieldIndex(string name)
        {
            // Linear search that returns the first field whose name matches, or -1. A null name
            // matches the first field added without one.
            int index = 0;
            foreach(CredentialField field in _fields)
            {
                if(field.FieldName == name)
                {
                    return index;
                }
                index++;
            }
            return -1;
        }

        public string GetStringValue(int dwFieldId)
        {
            Common.Log.AddHeader1("GetStringValue");
            Common.Log.AddText($"dwFieldId: {dwFieldId}", true, "GetStringValue");
            // The cast throws if the field's value is not a string; a null value comes back as
            // null.
            return (string)_fields[dwFieldId].Value;
        }

        public virtual CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS GetFieldOptions(int dwFieldId)
        {
            Common.Log.AddHeader1("GetFieldOptions");
            Common.Log.AddText($"dwFieldId: {dwFieldId}", true, "GetFieldOptions");

            Common.Log.AddText($"Returning {_fields[dwFieldId].Options}", true, "GetFieldOptions");
            return _fields[dwFieldId].Options;
        }

        public void SetValue(int dwFieldId, object val)
        {
            _fields[dwFieldId].Value = val;
        }
        public void AddValue(int dwFieldId, string value)
        {
            // Throws if the field was added without a values list.
            _fields[dwFieldId].Values.Add(value);
        }
        public void SetValues(int dwFieldId, List<string> values)
        {
            _fields[dwFieldId].Values = values;
        }

        public int GetValue(int dwFieldId)
        {
            // Unboxing throws if the value is null or not a boxed int.
            return (int)_fields[dwFieldId].Value;
        }

        public void SetState(int dwFieldId, _CREDENTIAL_PROVIDER_FIELD_STATE val)
        {
            _fields[dwFieldId].State = val;
        }
        public _CREDENTIAL_PROVIDER_FIELD_STATE GetState(int dwFieldId)
        {
            return _fields[dwFieldId].State;
        }

        public void SetLabel(int dwFieldId, string value)
        {
            _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR desc = _fields[dwFieldId].Descriptor;
            // Rebuilds the descriptor with the same id, type and GUID, so only the label changes.
            _fields[dwFieldId].Descriptor = new _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR()
            {
                dwFieldID = desc.dwFieldID,
                cpft = desc.cpft,
                pszLabel = value,
                guidFieldType = desc.guidFieldType
            };
        }

        public string GetLabel(int dwFieldId)
        {
            return _fields[dwFieldId].Descriptor.pszLabel;
        }

        public string GetForField(int dwFieldId)
        {
            return _fields[dwFieldId].ForField;
        }
        public void SetForField(int dwFieldId, string value)
        {
            _fields[dwFieldId].ForField = value;
        }

        public uint GetComboBoxValueCount(int dwFieldId)
        {
            return (uint)_fields[dwFieldId].Values.Count;
        }

        public string GetComboBoxValueAt(
            int dwFieldId,
            int dwItem)
        {
            return _fields[dwFieldId].Values[dwItem];
        }


        public void GetFieldState(int dwFieldId, List<string> displayGroups, string focusField, 
            out _CREDENTIAL_PROVIDER_FIELD_STATE pcpfs,
            out _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE pcpfis)
        {
            CredentialField field = _fields[dwFieldId];
            // A field without a display group always reports its own state. A grouped field is
            // hidden unless its group is in displayGroups, and that list is only read for grouped
            // fields, so a null displayGroups throws only for them.
            pcpfs = field.DisplayGroup == null || displayGroups.Contains(field.DisplayGroup) ?
                    field.State : _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN;

            // The named focus field is forced to focused. Every other field, or all of them when
            // focusField is null or empty, keeps its stored interactive state.
            pcpfis = !String.IsNullOrEmpty(focusField) && field.FieldName == focusField ?
                     _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED :
                     field.InteractiveState;
        }



        public void SetDefaultCredential(string sid)
        {

            Common.Log.AddHeader1("SetDefaultCredential");

            // A null sid becomes empty so IndexOf and the log calls get a string; it then matches
            // only an entry that is itself empty.
            if (sid == null)
                sid = "";
            
            Common.Log.AddText("Got sid: " + sid, true, "SetDefaultCredential");
            try
            {
                int index = Sids.IndexOf(sid);
                if (index > -1)
                {
                    Common.Log.AddText($"Setting default credential index to {index} for sid {sid}", true, "SetDefaultCredential");
                    DefaultCredential = index;
                    DefaultSid = sid;
                    // Usernames is read at the same index as Sids. If it is shorter, this throws
                    // after DefaultCredential and DefaultSid are already changed, and the catch
                    // only logs it.
                    DefaultUserName = Usernames[index];
                }
                else
                {
                    // When the sid is not found, the previous defaults are left as they were.
                    Common.Log.AddText($"Could not find a credential for sid {sid} in sids: {String.Join(",", Sids)}", true, "SetDefaultCredential");
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception setting default credential from sid {sid}. {ex}", true, "SetDefaultCredential");
            }
        }


    }
}
