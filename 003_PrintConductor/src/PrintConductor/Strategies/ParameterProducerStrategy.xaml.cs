using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Compression;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Windows;
using Microsoft.Win32;
using SharpCompress.Reader;
using Utils.Styles;
using Utils.Windows;
using System.Runtime.CompilerServices;
using PrintConductor.Commands;
using PrintConductor.Serialization;

namespace PrintConductor.Strategies
{
    public class ParameterProducerStrategy : Application
    {
        internal const string Name = "Print Conductor";
        internal List<string> m_FilterClient;
        internal string m_CollectionClient;
        internal string m_ComparatorClient;
        private bool m_AnnotationClient;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string ResetInstance(int spec_start = 7, int end_token = 0, bool isrole = true) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string ForgotInstance(string spec, string b) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string VisitInstance() =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CloneInstance(string reference, string token) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string RateInstance() =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string PostInstance(string key) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string WriteInstance(string reference, string visitor) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string ReadInstance(string item) =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string LoginInstance() =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void ListInstance(object v, UnhandledExceptionEventArgs col)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SelectInstance(object config, StartupEventArgs ivk)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void InterruptInstance(Window asset, WindowChrome_Style.WindowKind result)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCode]
        public void CalculateInstance()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.STAThreadAttribute()]
        public static void PublishInstance()
        {
            ParameterProducerStrategy app = new ParameterProducerStrategy();
            app.CalculateInstance();
            app.Run();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ParameterProducerStrategy()
        {
        }

        static ParameterProducerStrategy()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
