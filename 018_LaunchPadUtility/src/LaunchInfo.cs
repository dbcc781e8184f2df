using System;
using System.Collections.Generic;
using System.IO;

namespace LaunchPadUtility
{
    /// <summary>
    /// A product that exchanges map files with the program: its exe (relative to the program
    /// folder), the default name it goes by and the extension of its files.
    /// </summary>
    public class ExternalProduct
    {
        public string Name { get; set; }
        public string DefaultName { get; set; }
        public string ExePath { get; set; }
        public string Extension { get; set; }

        public ExternalProduct() { }

        public ExternalProduct(ExternalProduct other)
        {
            Name = other.Name;
            DefaultName = other.DefaultName;
            ExePath = other.ExePath;
            Extension = other.Extension;
        }
    }

    /// <summary>
    /// How the program was started and with which files.
    /// </summary>
    public class LaunchInfo
    {
        public enum LaunchMode
        {
            CommandLine,
            LaunchTE,
            LaunchPP
        }

        public LaunchMode curLaunchMode { get; set; }
        public string LaunchFileName { get; set; }
        public string TargetFile { get; set; }
        public ExternalProduct CurExternalProduct { get; set; }

        public LaunchInfo()
        {
            curLaunchMode = LaunchMode.CommandLine;
            LaunchFileName = string.Empty;
            TargetFile = string.Empty;
            CurExternalProduct = new ExternalProduct();
        }

        public LaunchInfo(LaunchInfo other)
        {
            curLaunchMode = other.curLaunchMode;
            LaunchFileName = other.LaunchFileName;
            TargetFile = other.TargetFile;
            CurExternalProduct = other.CurExternalProduct == null ? new ExternalProduct() : new ExternalProduct(other.CurExternalProduct);
        }
    }

    /// <summary>
    /// The inputs and metrics that carry life-cycle (time-phased) values, read from two text files
    /// with one "CostObjectInternalName,InternalName" pair a line; "*" as the cost object stands for
    /// any, and lines starting with "#" are comments. A missing file gives an empty list.
    /// </summary>
    public class LifeCylcleList
    {
        private readonly HashSet<string> inputs;
        private readonly HashSet<string> metrics;

        public LifeCylcleList(string inputListFile, string metricListFile)
        {
            inputs = Read(inputListFile);
            metrics = Read(metricListFile);
        }

        private static HashSet<string> Read(string file)
        {
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (!File.Exists(file)) return set;
            foreach (string line in File.ReadAllLines(file))
            {
                if (line.StartsWith("#")) continue;
                string[] parts = line.Split(',');
                if (parts.Length == 2) set.Add(parts[0].Trim() + "," + parts[1].Trim());
            }
            return set;
        }

        private static bool Contains(HashSet<string> set, string costObject, string name)
        {
            return set.Contains(costObject + "," + name) || set.Contains("*," + name);
        }

        public bool IsInputLifeCycle(string costObject, string input) { return Contains(inputs, costObject, input); }
        public bool IsMetricLifeCycle(string costObject, string metric) { return Contains(metrics, costObject, metric); }
    }
}
