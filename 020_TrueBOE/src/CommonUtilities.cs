namespace TrueBOE
{
    /// <summary>
    /// TrueBOE's files name the library's helper type and its Worksheet helpers as
    /// CommonUtilities.X and CommonUtilities.Worksheet.X, also where they import no namespace;
    /// within TrueBOE that name is this class, which hands on to the library's.
    /// </summary>
    internal class CommonUtilities : global::CommonUtilities.CommonUtilities
    {
        internal class Worksheet : global::CommonUtilities.Worksheet
        {
        }
    }
}
