/*
 * Declares the separator string that joins fields in delimited text.
 */
using Microsoft.Win32;

namespace TPDomain
{
    public class Utility
    {
        public const string Delimiter = "~!~";
    }
}
