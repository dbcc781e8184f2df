/*
 * Declares a messaging contract with five methods, for plain messages, status text, log entries,
 * two-part errors and yes/no questions, and five events with message arguments, one per kind, that
 * a client can subscribe to.
 */
using System;

namespace TruePlanningXLDomain
{
    public interface IMsgDispenser
    {
        //Take generated messages and return them to the client object.
        event EventHandler<MsgDispenser_DisplayMsgEventArgs> SendMsgEvent;
        event EventHandler<MsgDispenser_DisplayMsgEventArgs> SendStatusEvent;
        event EventHandler<MsgDispenser_DisplayMsgEventArgs> LogMsgEvent;
        event EventHandler<MsgDispencer_DisplayTwoPartMsgEventArgs> ErrorMsgEvent;
        event EventHandler<MsgDispenser_DisplayMsgEventArgs> AskYesNoEvent;

        void SendMsg(String inMsg);
        void SendStatus(string inStatus);
        void LogMsg(string msg);
        void SendErrMsg(string inMsg, string inDetail);
        void AskYesNo(String inMsg);
    }
}
