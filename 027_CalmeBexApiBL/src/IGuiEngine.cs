/*
 * Lets business logic send status text and messages to a user interface, ask it to choose one name
 * from a list, and pass a 2-D array tuple out and get one back.
 */
using System;
using System.Collections.Generic;

namespace CalmeBexApiBL
{
    public interface IGuiEngine
    {
        event EventHandler<IGuiEngine_SetStatus> SetStatusEvent;

        void SetStatus(string inMsg);

        string GetSelectedWbsName(List<string> names);

        Tuple<object[,], int, int> GetUpdatedUniqueIds(Tuple<object[,], int, int> inT);

        void DisplayMsg(string msg);
    }
}
