// Stand-in for the WeldeMex.Aceit.Licenser licence library (not to be had). It knows no licence:
// License.Validate finds none and a licence string is always refused, so callers take their
// no-licence path. Only the members that ACEIT Util calls.
using System;
using Microsoft.Win32;

namespace WeldeMex.Aceit.Licenser
{
    public enum LicenseGroupEnum { PC, SQL, DIR, OTHER, Aceel, Fullest }

    /// <summary>What the licence library asks of its host: where agreements and licence keys are kept.</summary>
    public interface IEnvironment
    {
        string GetLicenseAgreementPath();
        RegistryKey GetLicensesRegistryKey(bool writable);
    }

    public class LicenserException : Exception
    {
        public LicenserException(string message) : base(message) { }
    }

    public class License
    {
        /// <summary>The host's environment, set by the host before any licence is checked.</summary>
        public static IEnvironment Environment { get; set; }

        /// <summary>Reads a licence from its string; this stand-in accepts none.</summary>
        public License(string licenseString, bool validate)
        {
            throw new LicenserException("No valid licence was found.");
        }

        public LicenseGroupEnum Group { get; private set; }

        public void DisplayAgreement() { }

        /// <summary>Looks for a licence in one of the groups; this stand-in finds none.</summary>
        public static License Validate(bool isSilent, params LicenseGroupEnum[] groups)
        {
            return null;
        }
    }
}
