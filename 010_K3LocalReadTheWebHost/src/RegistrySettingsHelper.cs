/*
 * Writes and deletes the three browsers' native messaging registrations under one base key. Both
 * methods report failure by returning text, never by throwing: an empty string means success, and
 * otherwise the text is a prefixed error message. Callers therefore test the result for emptiness.
 */
using System;
using System.IO;
using Microsoft.Win32;

namespace K3LocalReadTheWebHost
{
    /// <summary>
    /// Registers this host's manifests with the browsers (the default value of each browser's
    /// NativeMessagingHosts key names the manifest file), and removes them again.
    /// </summary>
    internal static class RegistrySettingsHelper
    {
        private const string HOST_NAME = "com.welnemexedu.k3000.readtheweb";
        /// <summary>
        /// Every browser key ends in the same host name, so adding and removing always touch
        /// exactly these three paths.
        /// </summary>
        private const string CHROME_KEY = @"SOFTWARE\Google\Chrome\NativeMessagingHosts\" + HOST_NAME;
        private const string FIREFOX_KEY = @"SOFTWARE\Mozilla\NativeMessagingHosts\" + HOST_NAME;
        private const string EDGE_KEY = @"SOFTWARE\Microsoft\Edge\NativeMessagingHosts\" + HOST_NAME;

        /// <summary>Returns an empty string on success, else the error. A null baseKey means HKLM.</summary>
        public static string AddReadTheWebRegistryKeys(string path, RegistryKey baseKey)
        {
            try
            {
                baseKey = baseKey ?? Registry.LocalMachine;
                // CreateSubKey opens an existing key or creates it, so running the add twice just
                // rewrites the values. The empty value name sets the key's default value.
                using (RegistryKey chrome = baseKey.CreateSubKey(CHROME_KEY))
                    chrome.SetValue(string.Empty, Path.Combine(path, ReadTheWebHost.CHROME_READ_THE_WEB_JSON_FILE));
                using (RegistryKey firefox = baseKey.CreateSubKey(FIREFOX_KEY))
                    firefox.SetValue(string.Empty, Path.Combine(path, ReadTheWebHost.FIREFOX_READ_THE_WEB_JSON_FILE));
                // If a later key fails, the keys already written stay in place, and the returned
                // error text is the only sign of it.
                using (RegistryKey edge = baseKey.CreateSubKey(EDGE_KEY))
                    edge.SetValue(string.Empty, Path.Combine(path, ReadTheWebHost.EDGE_READ_THE_WEB_JSON_FILE));
                return string.Empty;
            }
            catch (Exception e)
            {
                return "Failed to add the Read The Web registry keys: " + e.Message;
            }
        }

        public static string RemoveReadTheWebRegistryKeys(RegistryKey baseKey)
        {
            try
            {
                baseKey = baseKey ?? Registry.LocalMachine;
                // With false, a key that does not exist is skipped without an exception, so
                // removing after a partial install, or no install, still returns an empty string.
                baseKey.DeleteSubKeyTree(CHROME_KEY, false);
                baseKey.DeleteSubKeyTree(FIREFOX_KEY, false);
                baseKey.DeleteSubKeyTree(EDGE_KEY, false);
                return string.Empty;
            }
            catch (Exception e)
            {
                return "Failed to remove the Read The Web registry keys: " + e.Message;
            }
        }
    }
}
