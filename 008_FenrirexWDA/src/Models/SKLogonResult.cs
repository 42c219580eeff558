using System;
using System.Collections.Generic;

namespace Fenrirex.WDA
{
    /// <summary>
    /// The service's answer to a security-key logon check: whether it passed, and what it tells
    /// the logon screen (an "error" text).
    /// </summary>
    [Serializable]
    public class SKLogonResult
    {
        public bool Result { get; set; }
        public Dictionary<string, object> Data { get; set; } = new Dictionary<string, object>();
    }
}
