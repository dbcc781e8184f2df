using System;

namespace LanviNia
{


    /// <summary>
    /// Inside LanviNia this name hides System.Version, despite the using directive.
    /// </summary>
    public class Version
    {
        public string GetVersion()
        {
            return "Version 1.0.0.0";
        }
    }
}
