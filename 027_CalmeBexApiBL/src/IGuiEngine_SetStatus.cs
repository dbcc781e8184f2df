using System;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Event for sending a string back to the GUI or console for status of the engine
    /// </summary>
    public class IGuiEngine_SetStatus : EventArgs
    {
        /// <summary>
        /// The message to write to the gui
        /// </summary>
        public string Msg {get; private set;}

        /// <summary>
        /// The message is fixed at construction, so handlers can read it but not change it.
        /// </summary>
        public IGuiEngine_SetStatus(string inMsg)
        {
            Msg = inMsg;
        }
    }
}
