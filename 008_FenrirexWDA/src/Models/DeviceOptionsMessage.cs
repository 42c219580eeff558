/*
 * Capabilities of one device at Path, reported as an extensions list and a map of named option
 * flags, which the helper methods turn into yes or no answers. Each option helper returns false
 * when Options is null or lacks the key, so a missing report reads as no support.
 */
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.Models;

public class DeviceOptionsMessage
{
    public string Path { get; set; }
    public bool IsFido2 { get; set; }
    public List<string> Extensions { get; set; }
    public Dictionary<string, bool> Options { get; set; }
    public int RetryCount { get; set; }
    public Guid AaGuid { get; set; }

    public DeviceOptionsMessage()
    {
    }

    public DeviceOptionsMessage(string path)
    {
        Path = path;
    }

    /// <summary>
    /// Copies only Path; extensions, options, retry count and AaGuid start empty, so the copy
    /// reports no capabilities.
    /// </summary>
    public DeviceOptionsMessage(DeviceOptionsMessage source)
    {
        Path = source.Path;
    }

    /// <summary>
    /// Returns false both for an absent key and for clientPin present but false, so it cannot tell
    /// a device without PIN support from one with no PIN set.
    /// </summary>
    public bool HasPin()
    {
        if (Options == null)
        {
            return false;
        }
        if (!Options.ContainsKey("clientPin"))
        {
            return false;
        }
        return Options["clientPin"];
    }

    public bool HasBioEnrolled()
    {
        if (Options == null)
        {
            return false;
        }
        if (!Options.ContainsKey("bioEnroll"))
        {
            return false;
        }
        return Options["bioEnroll"];
    }

    /// <summary>
    /// Checks only that the "bioEnroll" key is present, whatever its value; present but false
    /// means bio enrolment support with no fingerprint enrolled yet.
    /// </summary>
    public bool SupportsBioEnroll()
    {
        if (Options == null)
        {
            return false;
        }
        return Options.ContainsKey("bioEnroll");
    }

    /// <summary>
    /// Same pattern as HasPin: the "up" flag must be present and true.
    /// </summary>
    public bool SupportsUserPresence()
    {
        if (Options == null)
        {
            return false;
        }
        if (!Options.ContainsKey("up"))
        {
            return false;
        }
        return Options["up"];
    }

    public bool SupportsUserVerification()
    {
        if (Options == null)
        {
            return false;
        }
        if (!Options.ContainsKey("uv"))
        {
            return false;
        }
        return Options["uv"];
    }

    /// <summary>
    /// Matches "hmac-secret" by exact, case-sensitive string equality in the extensions list.
    /// </summary>
    public bool HasHmacSecret()
    {
        if (Extensions == null)
        {
            return false;
        }
        return Extensions.Contains("hmac-secret");
    }

    /// <summary>
    /// Logs the derived flags, not the raw map; user presence is not included.
    /// </summary>
    public override string ToString()
    {
        return $"DeviceOptionsMessage (IsFido2: {IsFido2}, RetryCount: {RetryCount}, HasPin: {HasPin()}, HasBioEnroll: {HasBioEnrolled()}, SupportsBioEnroll {SupportsBioEnroll()}, SupportsUv {SupportsUserVerification()}, HasHmacSecret: {HasHmacSecret()}, AaGuid: {AaGuid})";
    }
}
