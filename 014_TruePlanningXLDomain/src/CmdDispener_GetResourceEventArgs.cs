/*
 * Event arguments that carry the identifier string of a requested resource in resourceId.
 */
using System;

namespace TruePlanningXLDomain {
    public class CmdDispener_GetResourceEventArgs : EventArgs {
        public string resourceId;
    
        public CmdDispener_GetResourceEventArgs(string resId) {
            resourceId = resId;
        }
    }
}
