using Fenrirex.WDA.CredentialProvider.Interop;
using System.Collections.Generic;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// Provider and Dashboard Credential field class
    /// </summary>
    public class CredentialField
    {
        /// <summary>
        /// Field description - https://docs.microsoft.com/en-us/windows/win32/api/credentialprovider/ns-credentialprovider-_cpfielddescriptor
        /// </summary>
        public _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR Descriptor { get; set; }

        /// <summary>
        /// Field state - https://docs.microsoft.com/en-us/windows/win32/api/credentialprovider/ne-credentialprovider-cpfieldstate
        /// </summary>
        public _CREDENTIAL_PROVIDER_FIELD_STATE State { get; set; }

        /// <summary>
        /// Field interactive state - https://docs.microsoft.com/en-us/windows/win32/api/credentialprovider/ne-credentialprovider-field_interactive_state
        /// </summary>
        public _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE InteractiveState { get; set; }

        /// <summary>
        /// Field value
        /// </summary>
        public object Value { get; set; }

        /// <summary>
        /// To what group (tab) the field should belong in the dashboard, this is added to the field name for instance if the display
        /// group is value then the name would look like value_fieldname for instance matching(regex) ^value_(.*)$
        /// </summary>
        public string DisplayGroup { get; set; }

        /// <summary>
        /// Name of the field
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        /// For special cases like Field type CPFT_CHECKBOX to specify whether the setting belongs to the server or user setting.
        /// </summary>
        public string ForField { get; set; }

        /// <summary>
        /// List of options if the Field type is a a combobox (Settings.Settings section)
        /// </summary>
        public List<string> Values { get; set; }

        /// <summary>
        /// Field options like the field is visible in the password box
        /// </summary>
        public CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS Options { get; set; }
    }
}
