/*
 * Processes pending WPF dispatcher work on the current thread. DoEvents queues ExitFrame at
 * Background priority, then runs a nested frame that keeps dispatching higher-priority items until
 * ExitFrame ends it.
 */
using System;
using System.Windows.Threading;

namespace Utils
{
    public class DispatcherHelper
    {
        private static DispatcherOperationCallback exitFrameCallback = new DispatcherOperationCallback(ExitFrame);

        public static void DoEvents()
        {
            DispatcherFrame frame = new DispatcherFrame();
            DispatcherOperation op = Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, exitFrameCallback, frame);
            Dispatcher.PushFrame(frame);
            // If the frame ended before the queued callback ran, the callback is removed from the
            // queue so it does not run later.
            if (op.Status != DispatcherOperationStatus.Completed)
            {
                op.Abort();
            }
        }

        private static Object ExitFrame(Object state)
        {
            DispatcherFrame frame = state as DispatcherFrame;
            frame.Continue = false;
            return null;
        }
    }
}
