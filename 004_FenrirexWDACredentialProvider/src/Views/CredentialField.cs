/*
 * One input field of a credential view: the descriptor handed to the logon UI, its visibility and
 * focus state, its current value or combo-box items, the display group that can hide it, and the
 * name GetFieldIndex finds it by.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using System.Collections.Generic;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    public class CredentialField
    {
        public _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR Descriptor { get; set; }
        public _CREDENTIAL_PROVIDER_FIELD_STATE State { get; set; }
        public _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE InteractiveState { get; set; }
        public object Value { get; set; }
        public string DisplayGroup { get; set; }
        public string FieldName { get; set; }
        public string ForField { get; set; }
        public List<string> Values { get; set; }
        public CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS Options { get; set; }
    }
}
