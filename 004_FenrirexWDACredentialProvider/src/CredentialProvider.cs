/*
 * Implements the provider-level credential provider COM interfaces as an abstract base that
 * subclasses complete through IsSupported, Initialize and GetCredentialView. SetUsageScenario
 * stores the scenario and flags and rejects unsupported combinations. SetUserArray fills two
 * parallel lists of SIDs and qualified user names. GetCredentialCount hands those lists to the
 * subclass to build a CredentialView and caches it. Descriptor, option and credential lookups all
 * go through that cached view, so they return nothing or fail before GetCredentialCount has run.
 * Advise keeps the event sink that AdviseCredentialsChanged later uses to ask the host to
 * enumerate again.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Views;

namespace Fenrirex.WDA.CredentialProvider;

public abstract class CredentialProvider : ICredentialProvider, ICredentialProviderSetUserArray, ICredentialProviderCredentialWithFieldOptions
{
    private ICredentialProviderEvents _pcpe;
    private ulong _upAdviseContext;
    private CredentialView _view;
    /// <summary>
    /// Parallel to _usernames: index i in both lists describes the same user, because SetUserArray
    /// adds to both together or to neither.
    /// </summary>
    private readonly List<string> _sids = [];
    private readonly List<string> _usernames = [];
    private _CREDENTIAL_PROVIDER_USAGE_SCENARIO _cpus;
    private CredentialFlag _flags;
    private CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS _accountOptions;

    public virtual int SetUsageScenario(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags)
    {
        Common.Log.AddHeader1("SetUsageScenario");

        Common.Log.AddText($"cpus: {cpus}; dwFlags: {dwFlags}", methodName: "SetUsageScenario");

        _cpus = cpus;
        // The raw flag bits are kept as CredentialFlag and exposed through GetFlags.
        _flags = (CredentialFlag)dwFlags;

        if (!IsSupported(cpus, _flags))
        {
            // Scenario and flags are already stored at this point, but Initialize is skipped for
            // unsupported combinations.
            return HRESULT.E_NOTIMPL;
        }

        Initialize(cpus, _flags);

        return 0;
    }

    public virtual int SetSerialization(ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs)
    {
        Common.Log.AddHeader1("SetSerialization");

        Common.Log.AddText($"ulAuthenticationPackage: {pcpcs.ulAuthenticationPackage}", methodName: "SetSerialization");

        return 0;
    }

    public virtual int Advise(ICredentialProviderEvents pcpe, ulong upAdviseContext)
    {
        Common.Log.AddHeader1("Advise");

        Common.Log.AddText($"upAdviseContext: {upAdviseContext}", methodName: "Advise");

        if (pcpe != null)
        {
            _pcpe = pcpe;
            // The context is stored with the sink because CredentialsChanged must be called with
            // the same value.
            _upAdviseContext = upAdviseContext;

            Marshal.AddRef(Marshal.GetIUnknownForObject(pcpe));
        }

        return 0;
    }

    public virtual int UnAdvise()
    {
        Common.Log.AddHeader1("UnAdvise");

        if (_pcpe != null)
        {
            _pcpe = null;
        }

        if (_view != null)
        {
            _view.UnAdvise();
        }

        return 0;
    }

    /// <summary>
    /// Does nothing if Advise never received a sink or UnAdvise has cleared it.
    /// </summary>
    public virtual void AdviseCredentialsChanged() => _pcpe?.CredentialsChanged(_upAdviseContext);

    public virtual CredentialFlag GetFlags() => _flags;

    public virtual int GetFieldDescriptorCount(out uint pdwCount)
    {

        // _view is only assigned in GetCredentialCount; without a view no descriptors are reported.
        pdwCount = (uint)(_view?.DescriptorCount ?? 0);

        return 0;
    }

    public virtual int GetFieldDescriptorAt(uint dwIndex, [Out] nint ppcpfd)
    {
        // Fails with E_INVALIDARG both when no view exists yet and when the view rejects the
        // index.
        return _view?.GetField((int)dwIndex, ppcpfd) == true ? 0 : HRESULT.E_INVALIDARG;
    }

    public virtual int GetFieldOptions(uint dwIndex, out CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS cpcfo)
    {
        Common.Log.AddHeader1("GetFieldOptions");

        Common.Log.AddText($"dwIndex: {dwIndex}", methodName: "GetFieldOptions");

        // Without a view, default options are returned with success.
        cpcfo = _view?.GetFieldOptions((int)dwIndex) ?? default;

        return 0;
    }

    public virtual _CREDENTIAL_PROVIDER_USAGE_SCENARIO GetCurrentUsage() => _cpus;

    public virtual CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS GetAccountOptions() => _accountOptions;

    public virtual int GetCredentialCount(out uint pdwCount, out uint pdwDefault, out int pbAutoLogonWithDefault)
    {
        Common.Log.AddHeader1("GetCredentialCount");

        // The view is rebuilt on every call and replaces any earlier one, so it reflects the
        // latest SetUserArray lists and scenario.
        _view = GetCredentialView(_cpus, _flags, _sids, _usernames);

        if (_view == null)
        {
            Common.Log.AddText("Null view returned. Exiting.", methodName: "GetCredentialCount");

            pdwCount = 0;
            pdwDefault = 0;
            pbAutoLogonWithDefault = 0;

            return 0;
        }

        Common.Log.AddText($"Displaying user default credential: {CredentialView.DefaultCredential}", methodName: "GetCredentialCount");

        pdwCount = (uint)_view.CredentialCount;
        // DefaultCredential is read from CredentialView itself, not from this view instance.
        pdwDefault = (uint)CredentialView.DefaultCredential;
        // Auto logon with the default credential is never requested.
        pbAutoLogonWithDefault = 0;

        Common.Log.AddText($"Returning pdwCount: {pdwCount}, pdwDefault: {pdwDefault}, pbAutoLogonWithDefault: {pbAutoLogonWithDefault}", methodName: "GetCredentialCount");

        return 0;
    }

    public virtual int GetCredentialAt(uint dwIndex, out ICredentialProviderCredential ppcpc)
    {
        Common.Log.AddHeader1("GetCredentialAt");

        Common.Log.AddText($"dwIndex: {dwIndex}", methodName: "GetCredentialAt");

        // Relies on GetCredentialCount having produced a view; the view decides which credential
        // object index dwIndex maps to.
        ppcpc = _view.CreateCredential((int)dwIndex);

        if (ppcpc == null)
            return HRESULT.E_NOTIMPL;

        return 0;
    }

    public virtual int SetUserArray(ICredentialProviderUserArray users)
    {
        Common.Log.AddHeader1("SetUserArray");

        users.GetCount(out uint count);

        CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS options = default;
        users.GetAccountOptions(ref options);

        _accountOptions = options;

        Common.Log.AddText($"count: {count}; options: {options}", methodName: "SetUserArray");

        Common.Log.AddText($"Clearing sid and username array.", methodName: "SetUserArray");

        // Clearing first makes a repeated call replace the user set instead of appending to it.
        _sids.Clear();
        _usernames.Clear();

        ICredentialProviderUser user = null;
        Guid providerId = default;
        string sid = null;
        string username = null;

        for (uint i = 0; i < count; i++)
        {
            users.GetAt(i, ref user);

            try
            {
                user.GetProviderID(ref providerId);

                user.GetSid(ref sid);

                // The user name is read as the PKEY_Identity_QualifiedUserName property, converted
                // into the interop key struct.
                PropertyKeys.PropertyKey pk = PropertyKeys.Identity.QualifiedUserName;
                _tagpropertykey tagkey = default;

                tagkey.fmtid = pk.FormatId;
                tagkey.pid = (uint)pk.PropertyId;

                user.GetStringValue(ref tagkey, ref username);

                Common.Log.AddText($"providerId: {providerId}, sid: {sid}, PKEY_Identity_QualifiedUserName: {username}", methodName: "SetUserArray");

                // Both adds come after all three reads succeed, so a user whose reads throw is
                // skipped in both lists and their indices stay aligned.
                _sids.Add(sid);
                _usernames.Add(username);
            }
            catch (System.Exception ex)
            {
                // A failing user is logged and skipped; enumeration goes on with the next index.
                Common.Log.AddText("EXCEPTION: " + ex.Message, methodName: "SetUserArray");
            }
        }

        return 0;
    }

    /// <summary>
    /// Called from GetCredentialCount; returning null makes the provider report zero credentials.
    /// </summary>
    protected abstract CredentialView GetCredentialView(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags, List<string> sids, List<string> usernames);

    protected abstract bool IsSupported(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags);

    protected abstract void Initialize(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags);
}
