using System;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Event arguments for sending messages to the Aceit UI.
    /// </summary>
    public class TpToAceit_SetStatusMsgEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the message to show.
        /// </summary>
        public string Msg { get; private set; }


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="inMsg">The message to show</param>
        public TpToAceit_SetStatusMsgEventArgs(string inMsg)
        {
            // Msg can only be set here, so handlers always see the message given at construction.
            Msg = inMsg;
        }
    }
}
