namespace K3LocalReadTheWebHost
{
    /// <summary>Requests the extension sends, and the replies to them.</summary>
    internal enum MessageAction
    {
        Unknown,
        GetApiInfo,
        GetAuthenticationMethod,
        Authenticate,
        Cancel,
        GetDefinition,
        GetSpeech
    }

    /// <summary>Events K3 sends on its own.</summary>
    internal enum MessageEvent
    {
        Unknown,
        AuthChanged
    }

    internal enum RtwErrorCode
    {
        NO_ERROR = 0,
        INVALID_MESSAGE = 1,
        NO_K3_AVAILABLE = 2,
        NO_K3_RESPONSE = 3,
        AUTHORIZATION_FAILED = 4,
        ONLY_ONE_RUNNING_ERROR_MESSAGE = 5
    }

    internal enum RtwAuthenticationMethod
    {
        NONE,
        USERNAME,
        USERNAME_AND_PASSWORD
    }

    /// <summary>Where the K3 listener thread listens.</summary>
    internal class ConnectData
    {
        public string HostName { get; set; }
        public int Port { get; set; }
    }

    /// <summary>The user K3 reports as logged in.</summary>
    internal class AuthorizedEntity
    {
        public string displayName { get; set; }
        public string licenseType { get; set; }

        public override bool Equals(object obj)
        {
            return obj is AuthorizedEntity other && displayName == other.displayName && licenseType == other.licenseType;
        }

        public override int GetHashCode()
        {
            return (displayName ?? string.Empty).GetHashCode() ^ (licenseType ?? string.Empty).GetHashCode();
        }
    }
}
