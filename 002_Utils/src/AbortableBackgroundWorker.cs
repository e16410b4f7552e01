/*
 * A BackgroundWorker whose DoWork handler can be stopped by aborting the thread that runs it:
 * OnDoWork records that thread, Abort targets it, and the abort is turned into a cancelled result.
 */
using System.ComponentModel;
using System.Threading;

namespace Utils
{
    public class AbortableBackgroundWorker : BackgroundWorker
    {
        private Thread workerThread;

        protected override void OnDoWork(DoWorkEventArgs e)
        {
            workerThread = Thread.CurrentThread;
            try
            {
                base.OnDoWork(e);
            }
            catch (ThreadAbortException)
            {
                e.Cancel = true; //We must set Cancel property to true!
                Thread.ResetAbort(); //Prevents ThreadAbortException propagation
            }
            finally
            {
                // Cleared so that an Abort call made after the work has ended does nothing.
                workerThread = null;
            }
        }

        public void Abort()
        {
            if (workerThread != null)
            {
                workerThread.Abort();
                workerThread = null;
            }
        }
    }
}
