// Stand-in for the VSTO runtime (Microsoft.VisualStudio.Tools.Applications.Runtime): the attribute,
// host-item provider and cached-data host that an add-in's generated code names.
using System;
using System.Collections.Generic;

namespace Microsoft.VisualStudio.Tools.Applications.Runtime
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class StartupObjectAttribute : Attribute
    {
        public StartupObjectAttribute(int number)
        {
            Number = number;
        }

        public int Number { get; }
    }

    public interface IHostItemProvider
    {
    }

    /// <summary>Keeps which members of a host item are cached in the document; nothing is cached until an add-in asks.</summary>
    public sealed class CachedDataHost
    {
        private readonly HashSet<string> cached = new HashSet<string>();

        public bool IsCacheInitialized { get; private set; }

        public void FillCachedData(object hostItem)
        {
        }

        public void StartCaching(object hostItem, string memberName)
        {
            cached.Add(memberName);
            IsCacheInitialized = true;
        }

        public void StopCaching(object hostItem, string memberName) => cached.Remove(memberName);
        public bool IsCached(object hostItem, string memberName) => cached.Contains(memberName);
        public bool NeedsFill(object hostItem, string memberName) => false;
    }
}
