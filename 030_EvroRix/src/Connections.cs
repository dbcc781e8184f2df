using System;
using System.Data.Common;
using System.Data.SQLite;
using System.Windows.Forms;
using System.IO;
using System.Data;
using Microsoft.Win32;

namespace EvroRix {
	/// <summary>
	/// Manages the connection to the cache database.
	/// </summary>
	public class Connections {
		/// <summary>
		/// Becomes true only after the database connection has opened.
		/// </summary>
		private bool m_isValid = false;

		/// <summary>Gets connection string. </summary>
		public string ConnectionString { get { return m_connectionString; } }

		/// <summary>Gets whether connection is valid. </summary>
		public bool IsValid { get { return m_isValid; } }


		/// <summary>Gets the database file that represents the cache.</summary>
		public string SQLiteDBFile { get { return m_sqliteDBFile; } }

        /// <summary>Gets the SQLiteConnection object.</summary>
        public SQLiteConnection Connection { get { return m_sqliteConnection; } }

        /// <summary>The name of the database.</summary>
        private string m_dbName = "Cache";

		private string m_connectionString = "";
		private string m_sqliteDBFile = "";
		private SQLiteConnection m_sqliteConnection = null;


		/// <summary>Constructor. </summary>
		/// <param name="majorVersion">Enterprise major version ex: 16.</param>
		/// <param name="minorVersion">Enterprise minor version ex: 1.</param>
		public Connections(string majorVersion, string minorVersion) {
            // Opens the database immediately, so a constructed instance always holds an open
            // connection; a failure surfaces as an exception from the constructor.
            Initialize(majorVersion, minorVersion);
		}


		/// <summary>Initialize the variables. </summary>
		/// <param name="majorVersion">Enterprise major version ex: 16.</param>
		/// <param name="minorVersion">Enterprise minor version ex: 1.</param>
		private void Initialize(string majorVersion, string minorVersion) {
			// Closes any existing connection before the path is rebuilt. Validate must run last
			// because it reads m_sqliteDBFile.
			ClearConnectionInfo();
			SetDefaultConnectionInfo();
			Validate();
		}

		/// <summary>Clear the variables. </summary>
		public void ClearConnectionInfo() {
			// Closes and drops the connection, so Connection returns null until a new one is
			// opened.
			m_connectionString = "";

			if (m_sqliteConnection != null) {
				m_sqliteConnection.Close();
				m_sqliteConnection = null;
			}
		}

		private void SetDefaultConnectionInfo() {
            // Look in the registry to get the AppDataPath.
            string subKey =
                "Software" + "\\" +
                "TorsaNo" + "\\" +
                "TruePlanning_" + ApplicationSpace.ApplicationInfo.MajorVersion + "_" +
                ApplicationSpace.ApplicationInfo.MinorVersion;

            RegistryKey key = Registry.CurrentUser.OpenSubKey(subKey);
            object ret = key != null ? key.GetValue("AppDataPath", "") : null;

            string appDataPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);

            if (ret != null && ret.ToString() != "") {
                appDataPath = ret.ToString();
            }

            // The folder and the file are both named after m_dbName, and the file has no
            // extension. For example, a base of C:\Data gives C:\Data\Cache\Cache.
            m_sqliteDBFile = GlobalDefinitions.GetApplicationInAppDataPath() + @"\" + m_dbName + @"\" + m_dbName;

            // This is the SQLite "DataSource" key pointing at the file built above.
            m_connectionString = "DataSource = " + m_sqliteDBFile;
        }

		private bool IsValidString(string str) {
			bool isValid=true;

			if(string.IsNullOrEmpty(str)) isValid=false;
			else if (str.Trim().Length==0) isValid=false;

			return isValid;
		}

		/// <summary>Validate the connection string. </summary>
		private void Validate() {
			try {
				// If the file is missing, the environment setup runs once and the file is checked
				// again. A non-empty string from ConfigureEnvironment is treated as an error
				// message.
				if (!File.Exists(m_sqliteDBFile)) {
                    string ret = ApplicationSpace.TPSupport.ConfigureEnvironment("EvroRix");
                    if (!string.IsNullOrEmpty(ret)) {
                        throw new Exception("TPSupport.ConfigureEnvironment failed. \n\n" + ret);
                    }
                    if (!File.Exists(m_sqliteDBFile)) {
                        throw new Exception("Database file doesn't exist!!!");
                    }
				}

                // This instance owns the connection and keeps it open; ClearConnectionInfo is what
                // closes it.
                m_sqliteConnection = new SQLiteConnection(m_connectionString);
				m_sqliteConnection.Open();

				m_isValid=true;
			} catch(Exception ex) {
				// The user sees the error before it propagates. The instance is marked invalid and
				// the same message is rethrown, so callers must still catch.
				ApplicationSpace.EvroRixMessageBox.Show(ex.Message,"Invalid Connection",MessageBoxButtons.OK, MessageBoxIcon.Error);
				m_isValid=false;
                throw new Exception(ex.Message);
			}
		}
	}
}
