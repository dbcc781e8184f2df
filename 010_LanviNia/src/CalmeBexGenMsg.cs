/*
 * Relays text to subscribers through two events, one for messages to display and one for status
 * text; DisplayMessage and SetStatus wrap the string in the matching args type and raise the
 * event.
 */
using System;

namespace LanviNia
{
    public class CalmeBexGenMsgEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public CalmeBexGenMsgEventArgs(string inMsg )
        {
            Msg = inMsg;
        }
    }


    public class CalmeBexGenMsg_SetStatusEventArgs : EventArgs
    {
        /// <summary>
        /// Unlike Msg above, this field stays writable by handlers after construction.
        /// </summary>
        public string msg;

        public CalmeBexGenMsg_SetStatusEventArgs(string inmsg)
        {
            msg = inmsg;
        }
    }

    public class CalmeBexGenMsg
    {
        public event EventHandler<CalmeBexGenMsgEventArgs> DisplayMessageEvent;
        public event EventHandler<CalmeBexGenMsg_SetStatusEventArgs> SetStatusEvent;

        public void DisplayMessage(string inMsg)
        {
            // Invoking an event with no subscribers would throw NullReferenceException, so the
            // call silently does nothing then.
            if (DisplayMessageEvent != null)
            {
                DisplayMessageEvent(this, new CalmeBexGenMsgEventArgs(inMsg));
            }
        }
        public void SetStatus(string inMsg)
        {
            if (SetStatusEvent != null)
            {
                SetStatusEvent(this, new CalmeBexGenMsg_SetStatusEventArgs(inMsg));
            }
        }

    }
}
