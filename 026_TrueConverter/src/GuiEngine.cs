/*
 * Lets code running off the UI thread reach the main window. Each call is marshalled onto the
 * window's Dispatcher with a blocking Invoke, so callers wait for dialogs and receive their
 * results. SetMainWindow must run before any other method, since they all go through myMW.
 */
namespace TrueConverter
{
    using System;
    using System.Collections.Generic;
    using System.Windows;
    using CalmeBexApiBL;

    public class GuiEngine : IGuiEngine
    {
        // Main Window that owns me
        private IMainWindow myWindows;
        private MainWindow myMW;

        // delegates
        public delegate void DisplayMsgDelegate(string msg);

        #region events
        public event EventHandler<IGuiEngine_SetStatus> SetStatusEvent;
        #endregion
        public GuiEngine(IMainWindow inW)
        {
            myWindows = inW;
        }

        public void SetMainWindow(MainWindow inMW)
        {
            myMW = inMW;
        }

        public void SetStatus( string inMsg)
        {
            // With no subscriber the call does nothing; the event is copied to a local first, so
            // the lambda runs the handlers seen at the check.
            if(SetStatusEvent != null)
            {
                EventHandler<IGuiEngine_SetStatus> handler = SetStatusEvent;
                myMW.Dispatcher.Invoke(new Action(() => handler(this, new IGuiEngine_SetStatus(inMsg))), System.Windows.Threading.DispatcherPriority.Normal);
            }
        }

        public delegate string GetWbsNamesDelegate(List<string> names);

        public string GetSelectedWbsName(List<string> names)
        {
            GetWbsNamesDelegate d = new GetWbsNamesDelegate(myMW.GetWbsNames);
            // Returns an empty string when the user cancels the WBS dialog, as
            // MainWindow.GetWbsNames does.
            return (string)myMW.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal, new object[] { names});
        }

        public delegate Tuple<object[,], int, int> GetUpdatedUniqueIdsDelegate(Tuple<object[,], int, int> inT);
        public Tuple<object[,], int, int> GetUpdatedUniqueIds(Tuple<object[,], int, int> inT)
        {
            GetUpdatedUniqueIdsDelegate d = new GetUpdatedUniqueIdsDelegate(myMW.GetUpdatedUniqueIds);
            // Yields null when the user cancels the unique id dialog.
            return (Tuple<object[,], int, int>)myMW.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal, new object[] { inT });
        }
        public void DisplayMsg(string msg)
        {
            DisplayMsgDelegate d = new DisplayMsgDelegate(myMW.DisplayMsg);
            myMW.Dispatcher.Invoke(d, System.Windows.Threading.DispatcherPriority.Normal, new object[] { msg });
        }
    }
}
