/*
 * Event-argument types for the message dispenser. One carries a single message string, and the
 * other carries a message plus details for error reports.
 */
using System;

namespace TruePlanningXLDomain {
    public class MsgDispenser_DisplayMsgEventArgs : EventArgs {
        public string msg;
        public MsgDispenser_DisplayMsgEventArgs(string inMsg) {
            msg = inMsg;
        }
    }
    public class MsgDispencer_DisplayTwoPartMsgEventArgs : EventArgs {
        public string Msg;
        public string Details;
        public MsgDispencer_DisplayTwoPartMsgEventArgs(string inMsg,string inDetails) {
            Msg = inMsg;
            Details = inDetails;
        }
    }
}
