/*
 * Contract that writes a list of TPBOEAct items to a named file.
 */
using System.Collections.Generic;
using TPDomain;

namespace CalmeBexApiBL
{
    public interface IWordBridge
    {
        void CreateBOE(List<TPBOEAct> actList, string fileName);
    }
}
