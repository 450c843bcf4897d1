using PatcherCommon;

namespace K3LocalReadTheWebHost
{
    /// <summary>
    /// Tells which edition of K3 is installed, from the licence values that modUpgrade reads.
    /// </summary>
    internal class ProductIdentifier
    {
        private const string INSTALLED_KEY = @"SOFTWARE\DALNELIO\Welnemex 3000\Installed";

        public bool TestForWebLicenseProduct() => modUpgrade.RegistrySaysWebClient();

        public bool TestForNetLicenseProduct() => modUpgrade.RegistrySaysNetworkClient();

        public bool TestForBrivodorInstallation() => modUpgrade.GetRegistrySettingQuiet(INSTALLED_KEY, "Brivodor", "0") == "1";

        public bool TestForStandAloneProductWithMultipleUsers() =>
            !TestForNetLicenseProduct() && modUpgrade.GetRegistrySettingQuiet(INSTALLED_KEY, "MultipleUsers", "0") == "1";
    }
}
