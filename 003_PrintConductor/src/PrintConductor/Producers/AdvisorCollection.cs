/*
 * The WPF Application class. Its constructor creates a SingleAppInstance keyed by the program name
 * and subscribes to AppDomain.UnhandledException before any startup code runs. Application_Startup
 * decides whether the process keeps running: it returns early when FindError("/r") reports true or
 * m_KeepRunning is set, and otherwise shuts the application down. The remaining string methods
 * return either one of their arguments unchanged or an empty string.
 */
using System;
using System.Windows;

namespace PrintConductor.Producers
{
    public partial class AdvisorCollection : Application
    {
        /// <summary>
        /// This compile-time constant is passed to SingleAppInstance as its name, so every process
        /// started with this class passes the same value.
        /// </summary>
        internal const string Name = "Print Conductor";
        internal global::Utils.Win32.SingleAppInstance threadCollection;
        bool m_KeepRunning;

        internal global::System.Collections.Generic.List<string> _EventCollection;
        internal string m_SetterCollection;
        internal string _RoleCollection;
        internal global::PrintConductor.Mocks.FilterCollectionMock comparatorCollection;
        internal global::PrintConductor.Licensing.WorkerCandidateLicense facadeCollection;

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public AdvisorCollection()
        {
            this.threadCollection = new global::Utils.Win32.SingleAppInstance(Name);
            // Subscribing in the constructor puts the handler in place before the Startup event
            // fires.
            AppDomain.CurrentDomain.UnhandledException += this.CurrentDomain_UnhandledException;
        }

        static AdvisorCollection()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string FormatText(int count = 9, int start = 0, bool skip = true)
        {
            return "";
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string CheckText(string info)
        {
            return "";
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string LogoutError(string i, string vis)
        {
            // Passes vis through unchanged; i is not read.
            return vis;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string CancelError()
        {
            return "";
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string ReadError(string key, string result)
        {
            // Returns key unchanged; result is not read.
            return key;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string FillError()
        {
            return "";
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string DestroyError(string text)
        {
            return text;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string ResetError(string i)
        {
            return i;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string PrepareError(string instance, string token)
        {
            // Returns token unchanged; instance is not read.
            return token;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string UpdateError(string key)
        {
            return key;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string AwakeError()
        {
            return "";
        }

        /// <summary>
        /// HandleProcessCorruptedStateExceptions lets this handler receive corrupted-state
        /// exceptions too, and it requires SecurityCritical. The empty body does not stop the
        /// runtime from ending the process after an unhandled exception.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [global::System.Security.SecurityCritical]
        [global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        private void CurrentDomain_UnhandledException(object sender, global::System.UnhandledExceptionEventArgs e)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Application_Startup(object sender, global::System.Windows.StartupEventArgs e)
        {
            // The argument check comes first: when it reports true, startup ends here and
            // m_KeepRunning is never consulted.
            if (new global::PrintConductor.Wrappers.ApplicationArgsCollectionWrapper().FindError("/r"))
            {
                return;
            }

            if (this.m_KeepRunning)
            {
                return;
            }

            // Reached only when neither condition holds; Shutdown then ends the application.
            this.Shutdown();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void ListError(Window item, global::Utils.Styles.WindowChrome_Style.WindowKind reg)
        {
            /* do nothing */
        }
    }
}
