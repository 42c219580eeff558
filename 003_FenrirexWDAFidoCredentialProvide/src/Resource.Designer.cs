namespace Fenrirex.WDA.FidoCredentialProvider;

[global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
internal class Resource
{
    private static global::System.Resources.ResourceManager resourceMan;

    private static global::System.Globalization.CultureInfo resourceCulture;

    [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
    internal Resource()
    {
    }

    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    internal static global::System.Resources.ResourceManager ResourceManager
    {
        get
        {
            if ((resourceMan == null))
            {
                global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Fenrirex.WDA.FidoCredentialProvider.Resource", typeof(Resource).Assembly);
                resourceMan = temp;
            }
            return resourceMan;
        }
    }

    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    internal static global::System.Globalization.CultureInfo Culture
    {
        get
        {
            return resourceCulture;
        }
        set
        {
            resourceCulture = value;
        }
    }

    internal static string AccessCode
    {
        get
        {
            return ResourceManager.GetString("AccessCode", resourceCulture);
        }
    }

    internal static string AccountDisabled
    {
        get
        {
            return ResourceManager.GetString("AccountDisabled", resourceCulture);
        }
    }

    internal static string AccountExpired
    {
        get
        {
            return ResourceManager.GetString("AccountExpired", resourceCulture);
        }
    }

    internal static string AccountInvalid
    {
        get
        {
            return ResourceManager.GetString("AccountInvalid", resourceCulture);
        }
    }

    internal static string AccountRestricted
    {
        get
        {
            return ResourceManager.GetString("AccountRestricted", resourceCulture);
        }
    }

    internal static string CheckingPassword
    {
        get
        {
            return ResourceManager.GetString("CheckingPassword", resourceCulture);
        }
    }

    internal static string ConfirmPassword
    {
        get
        {
            return ResourceManager.GetString("ConfirmPassword", resourceCulture);
        }
    }

    internal static string ConfirmPin
    {
        get
        {
            return ResourceManager.GetString("ConfirmPin", resourceCulture);
        }
    }

    internal static string CouldNotSetPin
    {
        get
        {
            return ResourceManager.GetString("CouldNotSetPin", resourceCulture);
        }
    }

    internal static string CreatePasswordResetDisk
    {
        get
        {
            return ResourceManager.GetString("CreatePasswordResetDisk", resourceCulture);
        }
    }

    internal static string CreatePinUseKey
    {
        get
        {
            return ResourceManager.GetString("CreatePinUseKey", resourceCulture);
        }
    }

    internal static string EmergencyAccessCode
    {
        get
        {
            return ResourceManager.GetString("EmergencyAccessCode", resourceCulture);
        }
    }

    internal static string InsertKeyOrAccessCode
    {
        get
        {
            return ResourceManager.GetString("InsertKeyOrAccessCode", resourceCulture);
        }
    }

    internal static string InsertSecurityKey
    {
        get
        {
            return ResourceManager.GetString("InsertSecurityKey", resourceCulture);
        }
    }

    internal static string InsertSecurityKeyRegister
    {
        get
        {
            return ResourceManager.GetString("InsertSecurityKeyRegister", resourceCulture);
        }
    }

    internal static string InvalidAccessCode
    {
        get
        {
            return ResourceManager.GetString("InvalidAccessCode", resourceCulture);
        }
    }

    internal static string KeyRemoveSuccess
    {
        get
        {
            return ResourceManager.GetString("KeyRemoveSuccess", resourceCulture);
        }
    }

    internal static string KeySetupSuccess
    {
        get
        {
            return ResourceManager.GetString("KeySetupSuccess", resourceCulture);
        }
    }

    internal static string LogonFailure
    {
        get
        {
            return ResourceManager.GetString("LogonFailure", resourceCulture);
        }
    }

    internal static string LogonUnknownResult
    {
        get
        {
            return ResourceManager.GetString("LogonUnknownResult", resourceCulture);
        }
    }

    internal static string NewPassword
    {
        get
        {
            return ResourceManager.GetString("NewPassword", resourceCulture);
        }
    }

    internal static string NewPin
    {
        get
        {
            return ResourceManager.GetString("NewPin", resourceCulture);
        }
    }

    internal static string NewPinNoMatch
    {
        get
        {
            return ResourceManager.GetString("NewPinNoMatch", resourceCulture);
        }
    }

    internal static string NewPinNotNumeric
    {
        get
        {
            return ResourceManager.GetString("NewPinNotNumeric", resourceCulture);
        }
    }

    internal static string NotConfirmed
    {
        get
        {
            return ResourceManager.GetString("NotConfirmed", resourceCulture);
        }
    }

    internal static string NotRegistered
    {
        get
        {
            return ResourceManager.GetString("NotRegistered", resourceCulture);
        }
    }

    internal static string NotRemoved
    {
        get
        {
            return ResourceManager.GetString("NotRemoved", resourceCulture);
        }
    }

    internal static string OldPassword
    {
        get
        {
            return ResourceManager.GetString("OldPassword", resourceCulture);
        }
    }

    internal static string Password
    {
        get
        {
            return ResourceManager.GetString("Password", resourceCulture);
        }
    }

    internal static string PasswordFoundInBreach
    {
        get
        {
            return ResourceManager.GetString("PasswordFoundInBreach", resourceCulture);
        }
    }

    internal static string PasswordInvalidBreached
    {
        get
        {
            return ResourceManager.GetString("PasswordInvalidBreached", resourceCulture);
        }
    }

    internal static string PasswordInvalidLength
    {
        get
        {
            return ResourceManager.GetString("PasswordInvalidLength", resourceCulture);
        }
    }

    internal static string PasswordMustChange
    {
        get
        {
            return ResourceManager.GetString("PasswordMustChange", resourceCulture);
        }
    }

    internal static string PasswordNotUpdated
    {
        get
        {
            return ResourceManager.GetString("PasswordNotUpdated", resourceCulture);
        }
    }

    internal static string PasswordNotValid
    {
        get
        {
            return ResourceManager.GetString("PasswordNotValid", resourceCulture);
        }
    }

    internal static string PasswordServerUnavailable
    {
        get
        {
            return ResourceManager.GetString("PasswordServerUnavailable", resourceCulture);
        }
    }

    internal static string PasswordsNoMatch
    {
        get
        {
            return ResourceManager.GetString("PasswordsNoMatch", resourceCulture);
        }
    }

    internal static string PasswordUpdatedSuccessfully
    {
        get
        {
            return ResourceManager.GetString("PasswordUpdatedSuccessfully", resourceCulture);
        }
    }

    internal static string Pin
    {
        get
        {
            return ResourceManager.GetString("Pin", resourceCulture);
        }
    }

    internal static string PinNotNumeric
    {
        get
        {
            return ResourceManager.GetString("PinNotNumeric", resourceCulture);
        }
    }

    internal static string RegisterKey
    {
        get
        {
            return ResourceManager.GetString("RegisterKey", resourceCulture);
        }
    }

    internal static string RememberPassword
    {
        get
        {
            return ResourceManager.GetString("RememberPassword", resourceCulture);
        }
    }

    internal static string RemoveKey
    {
        get
        {
            return ResourceManager.GetString("RemoveKey", resourceCulture);
        }
    }

    internal static string RequirePassword
    {
        get
        {
            return ResourceManager.GetString("RequirePassword", resourceCulture);
        }
    }

    internal static string SecurePasswordProviderName
    {
        get
        {
            return ResourceManager.GetString("SecurePasswordProviderName", resourceCulture);
        }
    }

    internal static string SecurityKeyProviderName
    {
        get
        {
            return ResourceManager.GetString("SecurityKeyProviderName", resourceCulture);
        }
    }

    internal static string Submit
    {
        get
        {
            return ResourceManager.GetString("Submit", resourceCulture);
        }
    }

    internal static string Test
    {
        get
        {
            return ResourceManager.GetString("Test", resourceCulture);
        }
    }

    internal static string TouchKeyConfirm
    {
        get
        {
            return ResourceManager.GetString("TouchKeyConfirm", resourceCulture);
        }
    }

    internal static string UnknownError
    {
        get
        {
            return ResourceManager.GetString("UnknownError", resourceCulture);
        }
    }

    internal static string UpdatingPassword
    {
        get
        {
            return ResourceManager.GetString("UpdatingPassword", resourceCulture);
        }
    }

    internal static string Username
    {
        get
        {
            return ResourceManager.GetString("Username", resourceCulture);
        }
    }

    internal static string ValidatingAccessCode
    {
        get
        {
            return ResourceManager.GetString("ValidatingAccessCode", resourceCulture);
        }
    }

}
