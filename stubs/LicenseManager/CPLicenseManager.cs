// Stand-in for the outside licence library LicenseManager (CPLicenseManager), which is not served.
// It never grants a licence: every CPLicenseManager reports an error message. The plain work beside
// the licence check (licence settings in the registry, host ids, file contents, licence versions) is done for real.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace LicenseManager
{
    public class CPLicenseManager
    {
        public const int FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M = 1;
        public const int FRAMEWORK_ENTITY_TYPE_TRUEEXPLORER_M = 2;
        public const int FRAMEWORK_ENTITY_TYPE_EVRORIX_M = 3;
        public const int FRAMEWORK_ENTITY_TYPE_BOEEXPRESS_M = 4;

        public const string LICENSETYPE_STRING_SERVER_M = "Server";
        public const string LICENSETYPE_STRING_NODELOCKED_M = "NodeLocked";

        // Where the licence settings are kept.
        public const string REGISTRY_KEY = @"Software\LicenseManager";

        private readonly string m_errorMessage;

        // Checks out the licence of the entity: the stand-in refuses it every time.
        public CPLicenseManager(int entityType, uint languageCode)
        {
            m_errorMessage = "Not licensed: this licence library is a stand-in that grants no licence.";
        }

        public string GetErrorMessage()
        {
            return m_errorMessage;
        }

        // The host ids a licence can be locked to, one a line: host name and network addresses.
        public static string GetHostIdDisplayBox()
        {
            List<string> lines = new List<string>();
            lines.Add("Host name: " + Dns.GetHostName());
            foreach (NetworkInterface nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                byte[] address = nic.GetPhysicalAddress().GetAddressBytes();
                if (address.Length == 0 || address.All(b => b == 0))
                    continue;
                lines.Add("Ethernet (" + nic.Name + "): " + string.Join("", address.Select(b => b.ToString("X2"))));
            }
            return string.Join(Environment.NewLine, lines);
        }

        public static CPLicenseRegInfo ReadLicenseInfoFromRegistry()
        {
            CPLicenseRegInfo info = new CPLicenseRegInfo();
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(REGISTRY_KEY))
            {
                if (key == null)
                    return info;
                info.licenseType = (string)key.GetValue("LicenseType", "");
                info.originalLicenseFile = (string)key.GetValue("LicenseFile", "");
                info.portNumber = (string)key.GetValue("PortNumber", "");
                info.serverName = (string)key.GetValue("ServerName", "");
                info.licenseContent = (string)key.GetValue("LicenseContent", "");
                info.useLegacy = (string)key.GetValue("UseLegacy", "False") == bool.TrueString;
                info.allowServer = (string)key.GetValue("AllowServer", "False") == bool.TrueString;
                info.isPrice = (string)key.GetValue("IsPrice", "False") == bool.TrueString;
                info.success = true;
            }
            return info;
        }

        public static bool WriteLicenseInfoToRegistry(string licenseType, string originalLicenseFile, string portNumber, string serverName, bool useLegacy, bool allowServer, string licenseContent)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(REGISTRY_KEY))
                {
                    key.SetValue("LicenseType", licenseType ?? "");
                    key.SetValue("LicenseFile", originalLicenseFile ?? "");
                    key.SetValue("PortNumber", portNumber ?? "");
                    key.SetValue("ServerName", serverName ?? "");
                    key.SetValue("LicenseContent", licenseContent ?? "");
                    key.SetValue("UseLegacy", useLegacy.ToString());
                    key.SetValue("AllowServer", allowServer.ToString());
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        // The text of a licence file, or "" when it can't be read.
        public static string GetFileContents(string path)
        {
            try
            {
                return File.ReadAllText(path);
            }
            catch (Exception)
            {
                return "";
            }
        }

        // The licence version this library accepts: its own major.minor version.
        public static string GetCurrentVersion()
        {
            Version version = typeof(CPLicenseManager).Assembly.GetName().Version;
            return version.Major + "." + version.Minor;
        }

        // The version a licence text names on its "VERSION=..." line, or "" when it names none.
        public static string GetVersion(string licenseContent)
        {
            Match match = Regex.Match(licenseContent ?? "", @"^\s*VERSION\s*[=:]\s*(\S+)", RegexOptions.Multiline | RegexOptions.IgnoreCase);
            return match.Success ? match.Groups[1].Value : "";
        }
    }

    // The licence settings as kept in the registry.
    public class CPLicenseRegInfo
    {
        public string licenseType = "";
        public string originalLicenseFile = "";
        public string portNumber = "";
        public string serverName = "";
        public string licenseContent = "";
        public bool useLegacy;
        public bool allowServer;
        public bool isPrice;
        public bool success;
    }
}
