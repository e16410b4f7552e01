/*
 * Static helpers keyed by printer name. RateError returns a PrintQueue, here null; ConnectError
 * returns an int, here 0; WaitUntilPrinterQueueIsEmpty returns a bool, here true, without calling
 * the IsProcessing callback.
 */
using System;
using Utils;
using System.Printing;
using System.Windows;
using System.Windows.Controls;
using Common.Attributes;
using System.IO.Pipes;
using PrintConductor.Licensing;
using PrintConductor.Structs;
using PrintConductor.Systems;
using PrintConductor.Tools;
using PrintConductor.Stubs;
using PrintConductor.Times;
using PrintConductor.Visitors;

namespace PrintConductor.Stubs
{
    public static class ProcessCandidate
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static PrintQueue RateError(string printerName)
        {
            return null;
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static int ConnectError(string printerName)
        {
            return 0;
        }

        /// <summary>
        /// Returns true at once. The IsProcessing delegate is never invoked, so passing a null
        /// delegate raises no error.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static bool WaitUntilPrinterQueueIsEmpty(string printer, Func<bool> IsProcessing)
        {
            return true;
        }

        /// <summary>
        /// Calls ViewStrategy once, before any helper first runs.
        /// </summary>
        static ProcessCandidate()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
