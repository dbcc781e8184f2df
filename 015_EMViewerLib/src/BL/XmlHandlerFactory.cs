using System;
using System.Linq;
using System.Text;
using LaunchPadUtility;

namespace EMViewerLib.BL
{
	public static class XmlHandlerFactory
	{
		public enum HandlerType
		{
			Undefined,
			Test,
			Prod
		}

		public enum XmlVersion 
		{
			v1_0, v1_1, v1_2, v1_3, v1_4, Undefined
		}

		//current version
		static XmlVersion curVer;

		public static IXmlHandler GetCurrentHandler(IStringMapper sm)
		{
			return new XmlHandlerV1_4(sm);
		}

		/// <summary>
		/// Scans the file once for its version, then builds the matching reader. Returns null when
		/// the Version element holds an unrecognised value.
		/// </summary>
		public static IXmlHandler GetXmlHandler(string fileName, IStringMapper sm)
		{
			GetXmlVersion(fileName);
			IXmlHandler xh = null;
			switch (curVer)
			{
				case XmlVersion.v1_0:
					xh = new XmlHandlerV1_0(sm);
					break;
				case XmlVersion.v1_1:
					xh = new XmlHandlerV1_1(sm);
					break;
				case XmlVersion.v1_2:
					xh = new XmlHandlerV1_2(sm);
					break;
				case XmlVersion.v1_3:
					xh = new XmlHandlerV1_3(sm);
					break;
				case XmlVersion.v1_4:
					xh = new XmlHandlerV1_4(sm);
					break;
				default:
					xh = null;
					break;
			}
			return xh;
		}

		/// <summary>
		/// Sets the shared curVer from the first Version element. Finding 1.0 does not stop the
		/// scan, so a later Version element can still set another version. With none found, curVer
		/// becomes v1_0.
		/// </summary>
		private static void GetXmlVersion(string fileName)
		{
			bool foundVersion = false;
			using (System.Xml.XmlReader rdr = System.Xml.XmlReader.Create(fileName))
			{
				while (rdr.Read())
				{
					if ((rdr.NodeType == System.Xml.XmlNodeType.Element) && (rdr.Name == "Version"))
					{
						// Moves to the element's content. Unless that node's Value is exactly one
						// of the listed strings, the version becomes Undefined.
						rdr.Read();
						switch (rdr.Value)
						{
							case "1.0":
								//1.0 is applied below when no other version is found
								break;
							case "1.1":
								curVer = XmlVersion.v1_1;
								foundVersion = true;
								break;
							case "1.2":
								curVer = XmlVersion.v1_2;
								foundVersion = true;
								break;
							case "1.3":
								curVer = XmlVersion.v1_3;
								foundVersion = true;
								break;
							case "1.4":
								curVer = XmlVersion.v1_4;
								foundVersion = true;
								break;
							default:
								curVer = XmlVersion.Undefined;
								foundVersion = true;
								break;
						}
					}
					if (foundVersion)
						break;
				}
			}
			//if foundVersion is still false, no version was specified in the xml file - default to v1.0
			if (!foundVersion)
				curVer = XmlVersion.v1_0;
		}

		//the first line in the TPWbs.xml file (if created from Earned Value) has the encoding labeled "utf-16" instead of "utf-16le" - this messes up xml.net during the import process.
		//this method checks to see if the fileName has the bad "utf-16".
		//the second line (if created from Earned Value) contains a reference to the TPWbs.xsd file - this is also causing problems during the xml import.
		//this method checks the second line for that reference.
		public static bool FileContainsBadEncodingLabel(string fileName)
		{
			bool fileContainsBadEncoding = false;
			System.IO.StreamReader sr = new System.IO.StreamReader(fileName);
			//check first line
			string line = sr.ReadLine();
			// Any occurrence of utf-16 matches, so a utf-16le label also counts as bad.
			if (line.Contains("utf-16"))
			{
				fileContainsBadEncoding = true;
			}
			//check second line
			line = sr.ReadLine();
			// A file with fewer than two lines makes ReadLine return null and this call throw.
			if (line.Contains("TPWbs.xsd"))
			{
				fileContainsBadEncoding = true;
			}
			sr.Close();
			return fileContainsBadEncoding;
		}

		//this method takes in the filename of the TPWBS.xml file from an Earned Value dump
		//and creates a copy of the file with the following fixes:
		//1) the encoding attribute is changed from utf-16 to utf-8
		//2) the reference to the Interim File Specification TPWbs.xsd is changed to the correct version (based on the xml version)
		//and returns the filename (and path) to the temp file
		//this method requires that the first line is the xml declaration,
		//the second line is the XSD reference
		//and the third line is the Version node
		public static string FixBadEncodingLabel(string fileName)
		{
			System.IO.StreamReader sr = new System.IO.StreamReader(fileName);
			string id = sr.ReadLine();
			string tempFile = System.IO.Path.GetTempFileName();
			// Only the label text changes. The writer below re-encodes the content as UTF-8 with a
			// byte-order mark, so the label matches the bytes.
			id = id.Replace("utf-16le", "utf-16").Replace("utf-16", "utf-8");
			System.IO.StreamWriter sw = new System.IO.StreamWriter(tempFile, false, System.Text.Encoding.UTF8);
			sw.WriteLine(id);

			//next line is the XSD reference that we need to change based on the version node
			string XRef = sr.ReadLine();
			string fixedXRef = XRef;

			//point to version node
			string versionNode = sr.ReadLine();

			//check the XRef
			if (XRef.Contains("TPWbs.xsd"))
			{
				// Without a Version node on the third line, the file is treated as version 1.0.
				if (!versionNode.Contains("Version"))
				{
					fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_0.xsd");
				}
				else
				{
					// Checked in the order 1.0, 1.1, 1.2, 1.3, 1.4.
					if (versionNode.Contains("1.0"))
					{
						fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_0.xsd");
					}
					else if (versionNode.Contains("1.1"))
					{
						fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_1.xsd");
					}
					else if (versionNode.Contains("1.2"))
					{
						fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_2.xsd");
					}
					else if (versionNode.Contains("1.3"))
					{
						fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_3.xsd");
					}
					else if (versionNode.Contains("1.4"))
					{
						fixedXRef = XRef.Replace("TPWbs.xsd", "TPWbsV1_4.xsd");
					}
				}
			}
			sw.WriteLine(fixedXRef);
			// The third line is always copied as read, even when it is not a Version node.
			sw.WriteLine(versionNode);

			//copy the rest of the file without modifications
			while (sr.Peek() >= 0)
			{
				sw.WriteLine( sr.ReadLine());
			}
			//clean up
			sw.Flush();
			sw.Close();
			sr.Close();
			// The caller owns the temp file and removes it with DeleteTempXmlFile.
			return tempFile;
		}

		public static void DeleteTempXmlFile(string fileName)
		{
			System.IO.File.Delete(fileName);
		}
	}
}
