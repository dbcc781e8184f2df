/*
 * Checks the version strings and registry-driven help path that ApplicationInfo gives for the
 * MasterControl assembly, and what LicenseInfo reports when the licence library refuses a product.
 */
using AldaVio;
using global::GalvaNo;
using Microsoft.Win32;
using Xunit;

namespace Program.Tests.GalvaNo
{
    [Collection("TruePlanning registry")]
    public class AldaVioTests
    {
        [Fact]
        public void VersionsComeInTheFormsTheirReadersParse()
        {
            ApplicationInfo info = new ApplicationInfo(typeof(MasterControl).Assembly);
            // The same four version parts come comma-separated, dot-separated, and as a key name
            // that keeps only major and minor.
            Assert.Equal("16,2,0,0", info.BuildNumber);
            Assert.Equal("16.2.0.0", info.GetVersion());
            Assert.Equal("TruePlanning_16_2", info.GetTruePlanningName());

            // The version key names the install folder and language of the help pages.
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\TorsaNo\TruePlanning_16_2"))
            {
                key.SetValue("InstallDir", "/opt/tp");
                key.SetValue("CountryCode", "1031");
            }
            // SetDefaultValues runs only after the key is written, since the test expects it to
            // read InstallDir and CountryCode from there.
            info.SetDefaultValues(typeof(MasterControl).Assembly);
            Assert.Equal(1031u, info.CountryCode);
            // Backslashes are turned into slashes so the expected path holds whatever separator
            // GetHelpUrl joins with.
            Assert.Equal("/opt/tp/1031/Help/Findings.htm", info.GetHelpUrl("Findings").Replace('\\', '/'));
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\TorsaNo\TruePlanning_16_2"))
            {
                key.DeleteValue("InstallDir");
                key.DeleteValue("CountryCode");
            }
        }

        [Fact]
        public void ALicenceTheLibraryRefusesLeavesTheProductUnlicensedAndSaysWhy()
        {
            LicenseInfo license = new LicenseInfo(LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_EVRORIX_M, 1033);
            Assert.False(license.IsLicensed);
            Assert.NotEmpty(license.ErrorMessage);
            Assert.Equal(license.ErrorMessage, license.WarningMessage);
            Assert.StartsWith("Not licensed", license.DetailInformation);
        }
    }
}
