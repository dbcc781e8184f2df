/*
 * Declares what the main window must offer: status and message display, picking one name from a
 * list, and updating an (object[,], int, int) tuple.
 */
using CalmeBexApiBL;

namespace TrueConverter
{
    public interface IMainWindow
    {
        void SetStatus(string inMsg);
        string GetWbsName(System.Collections.Generic.List<string> names);
        System.Tuple<object[,], int, int> GetUpdatedUniqueIds(System.Tuple<object[,], int, int> inT);
        void DisplayMsg(string msg);

    }
}
