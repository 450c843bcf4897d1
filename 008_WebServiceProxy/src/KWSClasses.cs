using System.Collections.Generic;
using WebServiceProxy;

namespace KWSClasses
{
    /// <summary>The licence a login asks for.</summary>
    public enum KWSLoginRequestLicenseType
    {
        StandAlone = 0,
        Network = 1,
        WebLicense = 2
    }

    /// <summary>The outcome of a call: NoError, or what went wrong.</summary>
    public abstract class KWSResponse
    {
        public WebProxyErrorCode ErrorCode { get; set; }
        public string ErrorMessage { get; set; }
        public bool Success => ErrorCode == WebProxyErrorCode.NoError;
    }

    public class KWSLoginResponse : KWSResponse
    {
        public string SessionId { get; set; }
        public string UserId { get; set; }
        public string DisplayName { get; set; }
    }

    public class KWSKeepAliveResponse : KWSResponse { }

    public class KWSLogoutResponse : KWSResponse { }

    /// <summary>A named data point with its values.</summary>
    public class KWSDataPoint
    {
        public string Name { get; set; }
        public List<string> Values { get; set; } = new List<string>();
    }

    /// <summary>One client update: what was updated, from which version to which, and how it ended.</summary>
    public class KWSClientUpdateDataPoint
    {
        public string Product { get; set; }
        public string Edition { get; set; }
        public string FromVersion { get; set; }
        public string ToVersion { get; set; }
        public string Outcome { get; set; }
    }
}
