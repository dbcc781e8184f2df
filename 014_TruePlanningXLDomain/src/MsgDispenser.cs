/*
 * Turns plain method calls into events. Each method wraps its text in an event-args object and
 * raises the matching event, so subscribers decide how messages, status, log lines, errors and
 * yes/no questions are shown. When an event has no subscribers, the call does nothing.
 */
using System;

namespace TruePlanningXLDomain {
    public class MsgDispenser : IMsgDispenser {

        public event EventHandler<MsgDispenser_DisplayMsgEventArgs> SendMsgEvent;
        public event EventHandler<MsgDispenser_DisplayMsgEventArgs> SendStatusEvent;
        public event EventHandler<MsgDispenser_DisplayMsgEventArgs> LogMsgEvent;
        public event EventHandler<MsgDispencer_DisplayTwoPartMsgEventArgs> ErrorMsgEvent;
        public event EventHandler<MsgDispenser_DisplayMsgEventArgs> AskYesNoEvent;
        private bool isYes;

        public MsgDispenser() {
            isYes = false;
        }
        public void SendMsg(string msg) {
            if(SendMsgEvent != null) {
                SendMsgEvent(this, new MsgDispenser_DisplayMsgEventArgs(msg));
            }
        }
        public void SendStatus(string inStatus) {
            if(SendStatusEvent != null) {
                SendStatusEvent(this, new MsgDispenser_DisplayMsgEventArgs(inStatus));
            }
        }
        public void LogMsg(string msg) {
            if(LogMsgEvent != null) {
                LogMsgEvent(this, new MsgDispenser_DisplayMsgEventArgs(msg));
            }
        }
        /// <summary>
        /// An error carries a short message and a separate detail text in one two-part args object,
        /// so a handler can show them apart.
        /// </summary>
        public void SendErrMsg(string inMsg, string inDetail) {
            if(ErrorMsgEvent != null) {
                ErrorMsgEvent(this, new MsgDispencer_DisplayTwoPartMsgEventArgs(inMsg, inDetail));
            }
        }
        /// <summary>
        /// Resets isYes to false before raising the question event.
        /// </summary>
        public void AskYesNo(string inMsg) {
            isYes = false;
            if(AskYesNoEvent != null) {
                AskYesNoEvent(this, new MsgDispenser_DisplayMsgEventArgs(inMsg));
            }
        }
    }
}
