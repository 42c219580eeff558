// Stand-in for the AD FS external authentication SDK: the interfaces an additional-authentication
// adapter implements and the host objects it is handed, with the members the adapter (013) uses,
// as plain C#. Example/ holds the host that calls them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Claims;

namespace Microsoft.IdentityServer.Web.Authentication.External
{
    /// <summary>What the host loads: it describes itself, and runs each sign-in from begin to end.</summary>
    public interface IAuthenticationAdapter
    {
        IAuthenticationAdapterMetadata Metadata { get; }
        void OnAuthenticationPipelineLoad(IAuthenticationMethodConfigData configData);
        void OnAuthenticationPipelineUnload();
        bool IsAvailableForUser(Claim identityClaim, IAuthenticationContext authContext);
        IAdapterPresentation BeginAuthentication(Claim identityClaim, HttpListenerRequest request, IAuthenticationContext authContext);
        /// <summary>Null together with claims ends the step; a presentation is shown to the user instead.</summary>
        IAdapterPresentation TryEndAuthentication(IAuthenticationContext authContext, IProofData proofData, HttpListenerRequest request, out Claim[] outgoingClaims);
        IAdapterPresentation OnError(HttpListenerRequest request, ExternalAuthenticationException ex);
    }

    public interface IAuthenticationAdapterMetadata
    {
        string AdminName { get; }
        string[] AuthenticationMethods { get; }
        int[] AvailableLcids { get; }
        Dictionary<int, string> FriendlyNames { get; }
        Dictionary<int, string> Descriptions { get; }
        /// <summary>The claim types the host hands to the adapter as the identity claim.</summary>
        string[] IdentityClaims { get; }
        bool RequiresIdentity { get; }
    }

    public interface IAdapterPresentation
    {
        string GetPageTitle(int lcid);
    }

    /// <summary>A page the host shows: the form goes into the body, the pre-render text into the head.</summary>
    public interface IAdapterPresentationForm : IAdapterPresentation
    {
        string GetFormHtml(int lcid);
        string GetFormPreRenderHtml(int lcid);
    }

    /// <summary>One sign-in: Data is kept by the host from IsAvailableForUser to the end.</summary>
    public interface IAuthenticationContext
    {
        Dictionary<string, object> Data { get; }
        int Lcid { get; }
        string ActivityId { get; }
    }

    /// <summary>The fields the user posted from the form.</summary>
    public interface IProofData
    {
        Dictionary<string, object> Properties { get; }
    }

    /// <summary>The adapter's configuration as the administrator registered it.</summary>
    public interface IAuthenticationMethodConfigData
    {
        Stream Data { get; }
    }

    /// <summary>Thrown by the adapter; the host then calls OnError and shows what it returns.</summary>
    public class ExternalAuthenticationException : Exception
    {
        public ExternalAuthenticationException(string message, IAuthenticationContext context) : base(message)
        {
            Context = context;
        }

        public IAuthenticationContext Context { get; }
    }
}
