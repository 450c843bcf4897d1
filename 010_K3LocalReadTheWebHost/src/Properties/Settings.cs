using System.Configuration;

namespace K3LocalReadTheWebHost.Properties
{
    /// <summary>
    /// The host's settings, read from the applicationSettings section of its app.config.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [ApplicationScopedSetting]
        [DefaultSettingValue("Off")]
        public string LoggingLevel => (string)this["LoggingLevel"];

        [ApplicationScopedSetting]
        [DefaultSettingValue("20")]
        public int MaximumFailedConnections => (int)this["MaximumFailedConnections"];
    }
}
