/*
 * Works out which newer builds apply to the running product: it downloads a semicolon-separated
 * list from a cloud drive, parses each line and renders an HTML or plain-text report.
 * GetVersionUpdateMessages is the entry point. It checks preconditions, fetches the file to the
 * temp folder, has GetUpdateAndReleaseInfos parse and then delete it, and builds a ProductInfo for
 * the running build. GetLatestUpdatesAndReleasesForTarget then keeps the highest same-Minor update
 * and the highest full release that is newer on Major or Minor, and GenerateUpdateMessages formats
 * them. Exceptions raised inside GetVersionUpdateMessages are caught and shown as the report's
 * message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using AldaVio.Cloud;

namespace GalvaNo
{
    /// <summary>
    /// Four-part version parsed from comma-separated text such as "3,2,10,5"; VersionString keeps
    /// the raw text and also serves as the parsed flag that IsEmptyBuild checks.
    /// </summary>
    public class Version
    {
        public int Major { get; set; }
        public int Minor { get; set; }
        public int Build { get; set; }
        public int Revision { get; set; }

        public string VersionString { get; set; }

        public Version()
        {
            Clear();
        }

        private void Clear()
        {
            Major = 0;
            Minor = 0;
            Build = 0;
            Revision = 0;
            VersionString = "";
        }

        /// <summary>
        /// Requires exactly four comma-separated integers. Null input or a wrong part count returns
        /// early and leaves the fields as they were. A non-numeric part resets everything through
        /// Clear, so a half-parsed value never remains: "1,2,x,4" sets Major and Minor, then Build
        /// throws and Clear empties all four.
        /// </summary>
        public void FromString(string versionStr)
        {
            if (versionStr == null)
                return;

            List<string> versionList = versionStr.Split(',').ToList();

            if (versionList.Count != 4)
                return;

            try
            {
                Major = Convert.ToInt32(versionList[0]);
                Minor = Convert.ToInt32(versionList[1]);
                Build = Convert.ToInt32(versionList[2]);
                Revision = Convert.ToInt32(versionList[3]);
                VersionString = versionStr;
            }
            catch
            {
                Clear();
            }
        }

        /// <summary>
        /// True until a FromString call succeeds, because only a full parse sets VersionString.
        /// </summary>
        public bool IsEmptyBuild()
        {
            if (VersionString.Length == 0)
                return true;

            return false;
        }

        /// <summary>
        /// Compares the versions part by part from Major to Revision and returns 1, 0 or -1; a null
        /// sorts below any non-null value. Example: 2,1,0,0 against 2,0,9,9 ties on Major, then
        /// Minor 1 &gt; 0 returns 1 without looking at Build.
        /// </summary>
        public static int Compare(Version a, Version b)
        {
            if ((a == null) && (b == null))
                return 0;

            if ((a != null) && (b == null))
                return 1;

            if ((a == null) && (b != null))
                return -1;

            if (a.Major > b.Major)
                return 1;
            else if (a.Major == b.Major)
            {
                if (a.Minor > b.Minor)
                    return 1;
                else if (a.Minor == b.Minor)
                {
                    if (a.Build > b.Build)
                        return 1;
                    else if (a.Build == b.Build)
                    {
                        if (a.Revision > b.Revision)
                            return 1;
                        else if (a.Revision == b.Revision)
                            return 0;
                        else
                            return -1;
                    }
                    else
                        return -1;
                }
                else
                    return -1;
            }
            else
                return -1;
        }
    }
    /// <summary>
    /// Pairs a product name with its Version and a bit-width string ("32" or "64" elsewhere in this
    /// code). It describes both the running build and each downloaded entry.
    /// </summary>
    public class ProductInfo
    {
        public string Name { get; set; }
        public Version ProductVersion { get; set; }
        public string Bit { get; set; }

        public ProductInfo()
        {
            Name = "";
            ProductVersion = new Version();
            Bit = "";
        }

        /// <summary>
        /// Accepts "version;bit" or "name;version;bit"; any other token count leaves the object
        /// unchanged. Name and bit are trimmed, so "1,2,3,4; 64" yields Bit "64". A version token
        /// that is not four comma-separated integers leaves ProductVersion empty.
        /// </summary>
        public void FromString(string productInfoStr)
        {
            List<string> productInfoStrs = productInfoStr.Split(';').ToList();
            if (productInfoStrs.Count == 2)
            {
                ProductVersion.FromString(productInfoStrs[0]);
                Bit = productInfoStrs[1].Trim();
            }
            else if (productInfoStrs.Count == 3)
            {
                Name= productInfoStrs[0].Trim();
                ProductVersion.FromString(productInfoStrs[1]);
                Bit = productInfoStrs[2].Trim();
            }
            else
            {
                return;
            }

        }

        /// <summary>
        /// An update must match the target's bit width, Major and Minor, and be newer on Build, or
        /// on Revision when Build ties. Example: against target 3,2,10,0, 3,2,10,5 is an update,
        /// 3,2,9,9 is not, and 3,3,0,0 fails the Major/Minor match.
        /// </summary>
        public bool IsUpdateToTarget(ProductInfo targetProductInfo)
        {
            if (targetProductInfo == null)
            {
                return false;
            }

            if (Bit != targetProductInfo.Bit)
            {
                return false;
            }
            if (this.ProductVersion.Major == targetProductInfo.ProductVersion.Major
               && this.ProductVersion.Minor == targetProductInfo.ProductVersion.Minor)
            {
                if (this.ProductVersion.Build > targetProductInfo.ProductVersion.Build)
                {
                    return true;
                }
                else if (this.ProductVersion.Build == targetProductInfo.ProductVersion.Build)
                {
                    if(this.ProductVersion.Revision > targetProductInfo.ProductVersion.Revision)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
                return false;
        }

        /// <summary>
        /// A full release must match the bit width and be newer on Major, or equal on Major and
        /// newer on Minor; Build and Revision are ignored. Example: against target 3,2,10,0, both
        /// 3,3,0,0 and 4,0,0,0 qualify but 3,2,99,0 does not. IsUpdateToTarget requires equal Major
        /// and Minor, so no entry passes both tests.
        /// </summary>
        public bool IsFullReleaseToTarget(ProductInfo targetProductInfo)
        {
            if (targetProductInfo == null)
            {
                return false;
            }

            if (Bit != targetProductInfo.Bit)
            {
                return false;
            }
            if (this.ProductVersion.Major > targetProductInfo.ProductVersion.Major)
            {
                return true;
            }
            else if (this.ProductVersion.Major == targetProductInfo.ProductVersion.Major && this.ProductVersion.Minor > targetProductInfo.ProductVersion.Minor)
            {
                return true;
            }
            else
                return false;

        }
    }

    /// <summary>
    /// One parsed line of the downloaded list: product version and bit width, whether it is a full
    /// build or an update, its release date and its download link.
    /// </summary>
    public class UpdateAndReleaseInfo
    {
        public ProductInfo Product { get; set; }
        public bool IsFullBuild { get; set; }
        public DateTime ReleaseDate { get; set; }
        public string DownloadLink { get; set; }

        public UpdateAndReleaseInfo()
        {
            Product = new ProductInfo();
            IsFullBuild = false;
            ReleaseDate = DateTime.MinValue;
            DownloadLink = "";
        }

        /// <summary>
        /// Expects the tokens in the order version;bit;type;date;link, with the version written
        /// with commas. Each token is checked separately and the error texts are joined with line
        /// breaks, but the fields are assigned even when checks fail, so the caller discards the
        /// object whenever the returned string is not empty. Tokens are not trimmed, so " Update"
        /// fails the type check.
        /// </summary>
        public string FromString(string updateAndReleaseInfoStr)
        {
            string errorMessages = "";
            List<string> updateAndReleaseInfoList = updateAndReleaseInfoStr.Split(';').ToList();
            // Returns before any field is touched.
            if (updateAndReleaseInfoList.Count < Globals.CHECKFORUPDATE_TOKENSIZE)
            {
                return "missing information";
            }


            string productVersion = updateAndReleaseInfoList[0];
            string productType = updateAndReleaseInfoList[1];
            string updateType = updateAndReleaseInfoList[2];
            string relaseData = updateAndReleaseInfoList[3];
            string productDownloadLink = updateAndReleaseInfoList[4];

            System.Version version;
            // System.Version accepts two to four parts, so "3,2,10" passes here once the commas
            // become dots. ProductInfo.FromString below still leaves that version empty, because
            // Version.FromString needs exactly four parts.
            if (!System.Version.TryParse(productVersion.Replace(",", "."), out version))
            {
                errorMessages = errorMessages + Globals.GetDisplayName(26656, "Invalid version number.");
            }
            if (productType != "32" && productType != "64")
            {
                errorMessages = errorMessages + System.Environment.NewLine + Globals.GetDisplayName(26657, "Invalid bit.");
            }
            if (updateType != "Full Build" && updateType != "Update")
            {
                errorMessages = errorMessages + System.Environment.NewLine + Globals.GetDisplayName(26658, "Invalid release info.");
            }
            DateTime releaseDate = DateTime.MinValue;
            // DateTime.TryParse reads the date in the current culture's format; on failure
            // releaseDate stays DateTime.MinValue.
            if (!DateTime.TryParse(relaseData, out releaseDate))
            {
                errorMessages = errorMessages + System.Environment.NewLine + Globals.GetDisplayName(26659, "Invalid release date.");
            }

            // Rebuilt as "version; bit" so ProductInfo.FromString takes its two-token form; its
            // Trim removes the space.
            string productInfoAndType = productVersion + "; " + productType;

            Product.FromString(productInfoAndType);
            if (updateType == "Full Build")
            {
                IsFullBuild = true;
            }
            else
            {
                IsFullBuild = false;
            }
            ReleaseDate = releaseDate;
            DownloadLink = productDownloadLink;

            return errorMessages;
        }

    }
    /// <summary>
    /// Result of scanning the list for one target: the best update and the best full release found,
    /// either of which may be null.
    /// </summary>
    public class LastestUpdatesAndReleasesForTarget
    {
        public UpdateAndReleaseInfo Update { get; set; }
        public UpdateAndReleaseInfo Release { get; set; }
        public bool IsEmpty()
        {
            if (Update == null && Release == null)
            {
                return true;
            }
            return false;
        }
    }
    public class CheckForUpdatesEngine
    {
        /// <summary>
        /// Link targets placed in generated messages: the download page for updates and the contact
        /// page for full releases.
        /// </summary>
        private string m_priceDownloadPage = "https://www.contoso.example/download-product-updates/";
        private string m_priceContactPage = "https://www.contoso.example/contact/";
        /// <summary>
        /// Source of the list file, read only through GetFile in GetVersionUpdateMessages.
        /// </summary>
        private BaseCloudDrive m_baseCloudDrive;

        public CheckForUpdatesEngine(BaseCloudDrive cloudDrive)
        {
            m_baseCloudDrive = cloudDrive;
        }

        /// <summary>
        /// Returns null when either input is null or the target's version failed to parse, and
        /// callers treat that as no updates. Otherwise each entry is tested first as a full
        /// release, then as an update. A full release must also be flagged Full Build and an update
        /// must not be, so mismatched entries are skipped. Only a strictly higher Version.Compare
        /// replaces the current pick, so among equal versions the first in the list wins.
        /// </summary>
        private LastestUpdatesAndReleasesForTarget GetLatestUpdatesAndReleasesForTarget(List<UpdateAndReleaseInfo> updateAndReleaseInfos, ProductInfo targetProductInfo)
        {
            if (updateAndReleaseInfos == null || targetProductInfo == null)
            {
                return null;
            }
            if (targetProductInfo.ProductVersion.IsEmptyBuild())
            {
                return null;
            }

            LastestUpdatesAndReleasesForTarget lastestUpdatesAndReleasesForTarget = new LastestUpdatesAndReleasesForTarget();

            foreach (UpdateAndReleaseInfo updateAndReleaseInfo in updateAndReleaseInfos)
            {
                if (updateAndReleaseInfo.Product.IsFullReleaseToTarget(targetProductInfo))
                {
                    if (updateAndReleaseInfo.IsFullBuild)
                    {
                        if (lastestUpdatesAndReleasesForTarget.Release == null)
                        {
                            lastestUpdatesAndReleasesForTarget.Release = updateAndReleaseInfo;
                        }
                        else if (Version.Compare(updateAndReleaseInfo.Product.ProductVersion, lastestUpdatesAndReleasesForTarget.Release.Product.ProductVersion) > 0)
                        {
                            lastestUpdatesAndReleasesForTarget.Release = updateAndReleaseInfo;
                        }
                    }

                }
                else if (updateAndReleaseInfo.Product.IsUpdateToTarget(targetProductInfo))
                {
                    if (!updateAndReleaseInfo.IsFullBuild)
                    {
                         if (lastestUpdatesAndReleasesForTarget.Update == null)
                        {
                            lastestUpdatesAndReleasesForTarget.Update = updateAndReleaseInfo;
                        }
                        else if (Version.Compare(updateAndReleaseInfo.Product.ProductVersion, lastestUpdatesAndReleasesForTarget.Update.Product.ProductVersion) > 0)
                        {
                            lastestUpdatesAndReleasesForTarget.Update = updateAndReleaseInfo;
                        }
                    }
                }
            }

            return lastestUpdatesAndReleasesForTarget;
        }

        /// <summary>
        /// Formats one entry either as an HTML heading plus a two-row table or as plain lines. The
        /// product name comes from the target, while bit width, version and date come from the
        /// entry. Full builds point to the contact page and updates to the download page. A null
        /// entry returns an empty string, so callers can pass Update or Release without checking
        /// them.
        /// </summary>
        private string GenerateUpdateMessage(UpdateAndReleaseInfo updateAndReleaseInfo, ProductInfo targetProductInfo, bool isHtml)
        {
            if (updateAndReleaseInfo == null)
            {
                return "";
            }
            string updateMessage = "";
            if (isHtml)
            {

                if (updateAndReleaseInfo.IsFullBuild)
                {
                    updateMessage = updateMessage + "<h4>" + Globals.GetDisplayName(26641, "New Release: ") + "</h4>" + System.Environment.NewLine;
                }
                else
                {
                    updateMessage = updateMessage + "<h4>" + Globals.GetDisplayName(26642, "New Update: ") + "</h4>" + System.Environment.NewLine;
                }

                updateMessage = updateMessage + "<table>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<tr>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<th>" + Globals.GetDisplayName(26648,"Product") + "</th>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<th>" + Globals.GetDisplayName(26649, "Release Date") + "</th>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<th>" + Globals.GetDisplayName(26650, "Build Number") + "</th>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<th>" + Globals.GetDisplayName(26651, "Download Page") + "</th>" + System.Environment.NewLine;
                updateMessage = updateMessage + "</tr>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<tr>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<td>" + targetProductInfo.Name + " ( " + updateAndReleaseInfo.Product.Bit + " " + Globals.GetDisplayName(26644, "bit") + " )" + "</td>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<td>" + updateAndReleaseInfo.ReleaseDate.ToShortDateString() + "</td>" + System.Environment.NewLine;
                updateMessage = updateMessage + "<td>" + updateAndReleaseInfo.Product.ProductVersion.VersionString + "</td>" + System.Environment.NewLine;
                if (updateAndReleaseInfo.IsFullBuild)
                {
                    updateMessage = updateMessage + "<td>" + "<a href = \"" + m_priceContactPage + "\">" +Globals.GetDisplayName(26645, "Please Contact Contoso to get the new release.") + "</td>" + System.Environment.NewLine;
                }
                else
                {
                    updateMessage = updateMessage + "<td>" + "<a href = \"" + m_priceDownloadPage + "\">" + Globals.GetDisplayName(26652,"Contoso Download Page") + "</a>" + "</td>" + System.Environment.NewLine;
                }
                updateMessage = updateMessage + "</tr>" + System.Environment.NewLine;
                updateMessage = updateMessage + "</table>" + System.Environment.NewLine;
            }
            else
            {
                if (updateAndReleaseInfo.IsFullBuild)
                {
                    updateMessage = updateMessage + Globals.GetDisplayName(26641, "New Release: ") ;
                }
                else
                {
                    updateMessage = updateMessage + Globals.GetDisplayName(26642, "New Update: ");
                }
                updateMessage = updateMessage + targetProductInfo.Name + " (" + updateAndReleaseInfo.Product.ProductVersion.VersionString + ") ( " + updateAndReleaseInfo.Product.Bit + " " + Globals.GetDisplayName(26644, "bit") + " )";
                updateMessage = updateMessage + System.Environment.NewLine + Globals.GetDisplayName(26643, "Release Date: ") + updateAndReleaseInfo.ReleaseDate.ToShortDateString();
                updateMessage = updateMessage + System.Environment.NewLine;
                if (updateAndReleaseInfo.IsFullBuild)
                {
                    updateMessage = updateMessage + Globals.GetDisplayName(26645, "Please Contact Contoso to get the new release.");
                }
                else
                {
                    updateMessage = updateMessage + Globals.GetDisplayName(26646, "Download Page :") + m_priceDownloadPage;
                }
            }
            return updateMessage;
        }

        /// <summary>
        /// Starts from the up-to-date text, or from exceptionMessage when one is given, and keeps
        /// it only when no update or release is found. HTML output is always wrapped by
        /// GenreateFullHTML. In text mode a null lookup returns the starting text, a non-empty
        /// lookup replaces it with the entry blocks, and a blank line separates the two blocks only
        /// when both exist.
        /// </summary>
        private string GenerateUpdateMessages(List<UpdateAndReleaseInfo> updateAndReleaseInfos, ProductInfo targetProductInfo, bool isHtml, string exceptionMessage = "")
        {
            string updateMessage;

            if (exceptionMessage == "")
            {
                updateMessage = Globals.GetDisplayName(26640, "Your application is up to date.");
            }
            else
            {
                updateMessage = exceptionMessage;
            }

            // Null lists or a null target, as every error path passes, give null here and so
            // select the message-only output.
            LastestUpdatesAndReleasesForTarget lastestUpdatesAndReleasesForTarget = GetLatestUpdatesAndReleasesForTarget(updateAndReleaseInfos, targetProductInfo);

            if (isHtml)
            {
                if (lastestUpdatesAndReleasesForTarget == null || lastestUpdatesAndReleasesForTarget.IsEmpty())
                {
                    updateMessage = "<h3>" + updateMessage + "</h3>";
                }
                else
                {
                    updateMessage = "<h3>" + Globals.GetDisplayName(26653, "The following updates or new release are available.") + "</h3>";
                    updateMessage += System.Environment.NewLine;

                    updateMessage += GenerateUpdateMessage(lastestUpdatesAndReleasesForTarget.Update, targetProductInfo, true);
                    if (updateMessage.Length != 0)
                    {
                        updateMessage += "<br>";
                        updateMessage += System.Environment.NewLine;
                    }
                    updateMessage += GenerateUpdateMessage(lastestUpdatesAndReleasesForTarget.Release, targetProductInfo, true);
                }
                updateMessage = GenreateFullHTML(updateMessage);
            }
            else
            {
                if (lastestUpdatesAndReleasesForTarget == null)
                {
                    return updateMessage;
                }
                // When both picks are null the starting text stays, and the two empty blocks below
                // add nothing.
                if (!lastestUpdatesAndReleasesForTarget.IsEmpty())
                {
                    updateMessage = "";
                }

                updateMessage += GenerateUpdateMessage(lastestUpdatesAndReleasesForTarget.Update, targetProductInfo, false);

                string releaseMessage = GenerateUpdateMessage(lastestUpdatesAndReleasesForTarget.Release, targetProductInfo, false);
                if (releaseMessage.Length != 0 && updateMessage.Length != 0)
                {
                    updateMessage += System.Environment.NewLine;
                    updateMessage += System.Environment.NewLine;
                }
                updateMessage += releaseMessage;
            }

            return updateMessage;
        }

        /// <summary>
        /// Wraps a fragment in a full page with inline styles for table borders, padding,
        /// background and scrollbars, and puts a line break above and below the content.
        /// </summary>
        private string GenreateFullHTML(string htmlContent)
        {
            return "<!DOCTYPEhtml>" +
                     "<html><head>" +
                        "<style>" +
                            "table{" +
                            "font-family:arial,sans-serif;" +
                                "font-size:12px;" +
                                "border-collapse:collapse;" +
                                "width:100%;" +
                            "}" +
                            "th{" +
                                "border:1px solid #dddddd;" +
                                "text-align:left;" +
                                "padding:8px;" +
                            "}" +
                            "td{" +
                                "border:1px solid #dddddd;" +
                                "text-align:left;" +
                                "padding:8px;" +
                            "}" +

                             "body{" +
                             "background-color:#BBCEE6;" +
                             "}" +
                            "html,body" +
                            "{" +
                                "overflow:auto;" +
                                "scrollbar-base-color:#A8B9CF;" +
                                "scrollbar-face-color:#C0D3EB;" +
                                "scrollbar-arrow-color:#C0D3EB;" +
                            "}" +
                        "</style>" +

                     "</head>" +
                     "<body>" +
                            "<br>" +
                            htmlContent +
                            "<br>" +
                     "</body>" +
                "</html>";
        }
        /// <summary>
        /// Reads the downloaded file line by line. A line with too few tokens or a failed field
        /// check adds a message to errorList and is skipped. A line that passes but whose version
        /// did not parse into four parts is dropped without an error. The file is closed and
        /// deleted after the loop, so every check downloads it again.
        /// </summary>
        private List<UpdateAndReleaseInfo> GetUpdateAndReleaseInfos(string updateAndReleaseInfoFilePath, List<string> errorList)
        {
            List<UpdateAndReleaseInfo> updateAndReleaseInfos = new List<UpdateAndReleaseInfo>();
            StreamReader updateAndReleaseInfoFile = new System.IO.StreamReader(updateAndReleaseInfoFilePath);
            string updateAndReleaseInfoLine;
            while ((updateAndReleaseInfoLine = updateAndReleaseInfoFile.ReadLine()) != null)
            {
                if (updateAndReleaseInfoLine.Split(';').ToList().Count < Globals.CHECKFORUPDATE_TOKENSIZE)
                {
                    errorList.Add(Globals.GetDisplayName(26654, "Missing update information."));
                    continue;
                }
                UpdateAndReleaseInfo updateAndReleaseInfo = new UpdateAndReleaseInfo();

                string error = updateAndReleaseInfo.FromString(updateAndReleaseInfoLine);
                if (error != "")
                {
                    errorList.Add(error);
                    continue;
                }
                if (!updateAndReleaseInfo.Product.ProductVersion.IsEmptyBuild())
                {
                    updateAndReleaseInfos.Add(updateAndReleaseInfo);
                }
            }

            updateAndReleaseInfoFile.Close();
            File.Delete(updateAndReleaseInfoFilePath);

            return updateAndReleaseInfos;
        }
        /// <summary>
        /// Returns the up-to-date message without contacting the cloud when the product name is
        /// missing, Globals.CanSearchInternetTemplates is false or no connection is detected. Parse
        /// errors are thrown as one exception listing every bad line, and the catch below turns its
        /// text into the report message.
        /// </summary>
        public string GetVersionUpdateMessages(string productName, string buildNumber, bool isHtml)
        {
            try
            {
                if (string.IsNullOrEmpty(productName))
                {
                    return GenerateUpdateMessages(null, null, isHtml);
                }

                if (!Globals.CanSearchInternetTemplates())
                {
                    return GenerateUpdateMessages(null, null, isHtml);
                }

                if (!Globals.DetectInternetConnection())
                {
                    return GenerateUpdateMessages(null, null, isHtml);
                }
                string updateAndReleaseCollectionFileOnCloud = "UpdateAndReleaseInfo.txt";
                // The file is stored under a fixed name in the user's temp folder;
                // GetUpdateAndReleaseInfos deletes it after parsing.
                string updateAndReleaseCollectionFileLocationToStore = Path.Combine(Path.GetTempPath(), "UpdateAndReleaseInfo.txt");

                if (!m_baseCloudDrive.GetFile(updateAndReleaseCollectionFileOnCloud, updateAndReleaseCollectionFileLocationToStore))
                {
                    return GenerateUpdateMessages(null, null, isHtml, Globals.GetDisplayName(26655, "Can not get the update information file on the cloud."));
                }
                List<string> updateAndReleaseErrorList = new List<string>();
                List<UpdateAndReleaseInfo> updateAndReleaseInfos = GetUpdateAndReleaseInfos(updateAndReleaseCollectionFileLocationToStore, updateAndReleaseErrorList);
                // A single bad line rejects the whole list, even when other lines are valid.
                if (updateAndReleaseErrorList.Count > 0)
                {
                    throw new Exception(Globals.GetDisplayName(26660, "Invalid update information:") + System.Environment.NewLine + string.Join(System.Environment.NewLine, updateAndReleaseErrorList));
                }

                ProductInfo productInfo = new ProductInfo();

                string productType = "";
                // The executing assembly's architecture picks the bit width: X86 gives "32" and
                // every other value, MSIL included, gives "64". Only entries of that width can
                // match.
                if (Assembly.GetExecutingAssembly().GetName().ProcessorArchitecture == ProcessorArchitecture.X86)
                {
                    productType = "32";
                }
                else
                {
                    productType = "64";
                }

                // Forms the three-token "name;build;bit" string. buildNumber must be four
                // comma-separated integers; otherwise the target version stays empty and the
                // lookup reports no updates.
                string productInfoStr = productName + ";" + buildNumber + ";" + productType;
                productInfo.FromString(productInfoStr);

                return GenerateUpdateMessages(updateAndReleaseInfos, productInfo, isHtml);
            }
            catch (Exception e)
            {
                // Shows the exception text in place of the up-to-date message.
                return GenerateUpdateMessages(null, null, isHtml, e.Message);
            }
        }
    }
}
