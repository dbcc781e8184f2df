/*
 * Checks a product's licence once, when the object is built. The error text comes from a
 * CPLicenseManager made for the entity type and country code; if making it throws, the exception's
 * message is kept as the error instead. The registry's licence settings then fill the detail text:
 * for a server licence the source is port@server, otherwise the original licence file.
 */
using System;

using LicenseManager;

namespace AldaVio
{
    /// <summary>
    /// The licence of one product, checked out once from the licence library when built. The
    /// product is licensed only when the library reports no error.
    /// </summary>
    public class LicenseInfo
    {
        public string ErrorMessage { get; private set; }
        public string WarningMessage { get; private set; }
        public string DetailInformation { get; private set; }

        public bool IsLicensed
        {
            get { return string.IsNullOrEmpty(ErrorMessage); }
        }

        public LicenseInfo(int entityType, uint countryCode)
        {
            try
            {
                CPLicenseManager licenseManager = new CPLicenseManager(entityType, countryCode);
                ErrorMessage = licenseManager.GetErrorMessage();
            }
            catch (Exception ex)
            {
                ErrorMessage = ex.Message;
            }

            // This read is outside the try, so an exception from it leaves the constructor.
            CPLicenseRegInfo regInfo = CPLicenseManager.ReadLicenseInfoFromRegistry();
            string source = regInfo.licenseType == CPLicenseManager.LICENSETYPE_STRING_SERVER_M
                ? regInfo.portNumber + "@" + regInfo.serverName
                : regInfo.originalLicenseFile;
            DetailInformation = (IsLicensed ? "Licensed" : "Not licensed")
                + (string.IsNullOrEmpty(regInfo.licenseType) ? "" : " (" + regInfo.licenseType + ": " + source + ")");
            WarningMessage = IsLicensed ? "" : ErrorMessage;
        }
    }
}
