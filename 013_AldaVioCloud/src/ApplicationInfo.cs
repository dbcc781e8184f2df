using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

using Microsoft.Win32;

namespace AldaVio
{
    /// <summary>
    /// What a program of the suite knows about itself: the attributes and file version of its
    /// assembly, and the install folder and language that the TruePlanning registry key holds for
    /// that version.
    /// </summary>
    public class ApplicationInfo
    {
        public string Title { get; set; }
        public string Description { get; private set; }
        /// <summary>
        /// The file version in the comma form of a version resource, e.g. "16,2,1045,7".
        /// </summary>
        public string BuildNumber { get; private set; }
        public string MajorVersion { get; private set; }
        public string MinorVersion { get; private set; }
        public uint CountryCode { get; private set; }
        public string InstallDir { get; private set; }
        public string Website { get; private set; }
        public FileVersionInfo FileVersionInfo { get; private set; }

        public ApplicationInfo(Assembly assembly)
        {
            SetDefaultValues(assembly);
        }

        public void SetDefaultValues(Assembly assembly)
        {
            AssemblyTitleAttribute title = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyTitleAttribute));
            AssemblyDescriptionAttribute description = (AssemblyDescriptionAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyDescriptionAttribute));
            Title = title != null && title.Title != "" ? title.Title : assembly.GetName().Name;
            Description = description != null && description.Description != "" ? description.Description : Title;

            FileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);
            MajorVersion = FileVersionInfo.FileMajorPart.ToString();
            MinorVersion = FileVersionInfo.FileMinorPart.ToString();
            BuildNumber = string.Join(",", FileVersionInfo.FileMajorPart, FileVersionInfo.FileMinorPart, FileVersionInfo.FileBuildPart, FileVersionInfo.FilePrivatePart);
            Website = "www.product-site.example";

            // The install folder and language stand under the version's key; without them the
            // program's own folder and US English (1033) are taken.
            InstallDir = Path.GetDirectoryName(assembly.Location);
            CountryCode = 1033;
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\TorsaNo\" + GetTruePlanningName(), false))
            {
                if (key != null)
                {
                    InstallDir = key.GetValue("InstallDir", InstallDir).ToString();
                    uint countryCode;
                    if (uint.TryParse(key.GetValue("CountryCode", "1033").ToString(), out countryCode))
                        CountryCode = countryCode;
                }
            }
        }

        /// <summary>
        /// The four-part file version, e.g. "16.2.1045.7".
        /// </summary>
        public string GetVersion()
        {
            return string.Join(".", FileVersionInfo.FileMajorPart, FileVersionInfo.FileMinorPart, FileVersionInfo.FileBuildPart, FileVersionInfo.FilePrivatePart);
        }

        /// <summary>
        /// The name of the TruePlanning version the program belongs to, as its registry key and
        /// application data folder are named: "TruePlanning_16_2".
        /// </summary>
        public string GetTruePlanningName()
        {
            return "TruePlanning_" + MajorVersion + "_" + MinorVersion;
        }

        /// <summary>
        /// The help page of a topic, in the language folder of the install folder.
        /// </summary>
        public string GetHelpUrl(string topic)
        {
            return Path.Combine(Path.Combine(Path.Combine(InstallDir, CountryCode.ToString()), "Help"), topic + ".htm");
        }
    }
}
