/*
 * A static helper class with three string-handling methods: RegisterReponse and DisableReponse
 * give null, and FindReponse sets its out string to null and returns the default Utils.RC. Two
 * nested static classes each hold one call-site field for converting an object into a
 * Shell32.ShellLinkObject.
 */
using PrintConductor.Stubs;
using PrintConductor.Views;
using System;
using System.Drawing.Imaging;
using System.IO.Compression;
using System.Printing;
using System.Windows;
using System.Windows.Forms;

namespace PrintConductor.Writers
{
    public static class ExporterWriter
    {

        /// <summary>
        /// Runs PrepareWatcher and then DeleteWatcher once, before any of the static methods first
        /// executes.
        /// </summary>
        static ExporterWriter()
        {
            Common.RepositoryConfiguration.PrepareWatcher();
            Common.RepositoryConfiguration.DeleteWatcher();
        }

        public static string RegisterReponse(string setup)
        {
            return default;
        }

        /// <summary>
        /// Callers get the default Utils.RC and a null reg for any input.
        /// </summary>
        public static Utils.RC FindReponse(string instance, out string reg)
        {
            reg = default;
            return default;
        }

        private static string DisableReponse(string setup)
        {
            return default;
        }
        private static class AlgoReaderAdapter
        {
            /// <summary>
            /// Caches a dynamic conversion from object to Shell32.ShellLinkObject; it starts null,
            /// and nothing here assigns it.
            /// </summary>
            public static System.Runtime.CompilerServices.CallSite<System.Func<System.Runtime.CompilerServices.CallSite, Object, Shell32.ShellLinkObject>> m_HelperReader;

            static AlgoReaderAdapter()
            {
                Common.RepositoryConfiguration.PrepareWatcher();
                Common.RepositoryConfiguration.DeleteWatcher();
            }
        }

        private static class GetterReader
        {
            /// <summary>
            /// A second, independent call site of the same type, so each cache binds separately.
            /// </summary>
            public static System.Runtime.CompilerServices.CallSite<System.Func<System.Runtime.CompilerServices.CallSite, Object, Shell32.ShellLinkObject>> _AdapterReader;

            static GetterReader()
            {
                Common.RepositoryConfiguration.PrepareWatcher();
                Common.RepositoryConfiguration.DeleteWatcher();
            }
        }
    }
}
