using System.ComponentModel;
using System.Threading;

namespace GalvaNo
{
    /// <summary>
    /// A BackgroundWorker whose work can be stopped at once: Abort ends the worker thread, and
    /// RunWorkerCompleted then reports the work as cancelled.
    /// </summary>
    public class AbortableBackgroundWorker : BackgroundWorker
    {
        private Thread _workerThread;

        protected override void OnDoWork(DoWorkEventArgs e)
        {
            _workerThread = Thread.CurrentThread;
            try
            {
                base.OnDoWork(e);
            }
            catch (ThreadAbortException)
            {
                e.Cancel = true;
                Thread.ResetAbort();
            }
            finally
            {
                _workerThread = null;
            }
        }

        public void Abort()
        {
            Thread workerThread = _workerThread;
            if (workerThread != null)
            {
                workerThread.Abort();
            }
        }
    }
}
