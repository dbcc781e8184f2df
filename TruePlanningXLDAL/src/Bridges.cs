using System;
using System.IO;
using Microsoft.Win32;

namespace TruePlanningXLDAL
{
    /// <summary>Files the add-in reads and writes beside its projects.</summary>
    public interface IFileBridge
    {
        bool FileExists(string path);
    }

    /// <summary>The XML documents the add-in keeps, such as its preferences.</summary>
    public interface IXmlBridge
    {
        /// <summary>The document's text, or null when there is no such file.</summary>
        string ReadXml(string path);
        void WriteXml(string path, string xml);
    }

    /// <summary>Values of the current user's registry.</summary>
    public interface IRegBridge
    {
        string GetValue(string keyPath, string valueName, string defaultValue);
    }

    /// <summary>The add-in's log file.</summary>
    public interface ILogManager
    {
        void Log(string msg);
    }

    public class FileBridge : IFileBridge
    {
        public bool FileExists(string path)
        {
            return File.Exists(path);
        }
    }

    public class XmlBridge : IXmlBridge
    {
        public string ReadXml(string path)
        {
            return File.Exists(path) ? File.ReadAllText(path) : null;
        }

        public void WriteXml(string path, string xml)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, xml);
        }
    }

    public class RegBridge : IRegBridge
    {
        public string GetValue(string keyPath, string valueName, string defaultValue)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath))
            {
                return key?.GetValue(valueName) as string ?? defaultValue;
            }
        }
    }

    /// <summary>Appends time-stamped lines to one file.</summary>
    public class LogManager : ILogManager
    {
        private readonly string myPath;

        public LogManager(string path)
        {
            myPath = path;
        }

        public void Log(string msg)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(myPath));
            File.AppendAllText(myPath, DateTime.Now.ToString("s") + " " + msg + Environment.NewLine);
        }
    }
}
