/*
 * Static helpers typed around System.Printing queues. ListDic returns a null PrintQueue for any
 * key, OrderDic returns 0 for any string, and WaitUntilPrinterQueueIsEmpty returns true at once
 * without calling its IsProcessing callback. The static constructor calls PrepareWatcher and then
 * DeleteWatcher once.
 */
using System;
using System.Printing;
using System.Runtime.CompilerServices;
using PrintConductor.Common;
using PrintQueue = System.Printing.PrintQueue;

namespace PrintConductor.Rules
{
    public static class WatcherStatus
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static PrintQueue ListDic(string key)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int OrderDic(string item)
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool WaitUntilPrinterQueueIsEmpty(string printer, Func<bool> IsProcessing)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static WatcherStatus()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
