/*
 * Reads optional debug settings from the application's appSettings and converts each one to its
 * property's type. A missing key falls back to a default. Every property read calls LoadAppSetting
 * again, so no value is cached.
 */
using System;
using System.Configuration;
using System.Linq;

namespace K3LocalReadTheWebHost
{
    public static class ApplicationSettingsHelper
    {
        private static TReturnType LoadAppSetting<TReturnType>(string name, bool required,
            TReturnType defaultValue)
        {
            // A missing key throws only when required is true. Otherwise the caller's defaultValue
            // is returned unchanged.
            if (ConfigurationManager.AppSettings.AllKeys.Contains(name) == false)
            {
                if (required)
                {
                    throw new ConfigurationErrorsException($"Required setting missing: {name}");
                }
                else
                {
                    return defaultValue;
                }
            }

            var settingsReader = new AppSettingsReader();
            // A key that is present but cannot convert, such as "abc" for an int, makes GetValue
            // throw instead of falling back to defaultValue.
            return (TReturnType)settingsReader.GetValue(name, typeof(TReturnType));

        }

        //All of these are debugging setting for the local version so they will not show up in the web host - not even as blank strings.
        public static bool UseK3Simulator => LoadAppSetting<bool>("UseK3Simulator", false, false);
        public static string DebugAuthenticationMethod => LoadAppSetting<string>("DebugAuthenticationMethod", false, string.Empty);
        public static string DebugK3Location => LoadAppSetting<string>("DebugK3Location", false, string.Empty);
        /// <summary>
        /// With no keys present, the two ports default to 11000 and 11100.
        /// </summary>
        public static int K3ServicePort => LoadAppSetting<int>("K3ServicePort", false, 11000);
        public static int K3RtwHostPort => LoadAppSetting<int>("K3RtwHostPort", false, 11100);
    }
}
