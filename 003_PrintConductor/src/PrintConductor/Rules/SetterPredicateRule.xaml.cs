namespace PrintConductor.Rules
{
    using PrintConductor.Roles;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Windows;

    public class SetterPredicateRule : Application
    {
        internal const String Name = "Print Conductor";

        internal Utils.Win32.SingleAppInstance m_CandidateStatus;
        internal List<String> m_ManagerStatus;
        internal String _TagStatus;
        internal String m_ParamStatus;
        internal PrintConductor.Stubs.ListenerStatusStub _RoleStatus;
        internal StructStatus connectionStatus;
        private bool poolStatus;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private String CallDic(int def = 10, int row_cust = 0, bool isrole = true)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private String CreateDic(String def)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String IncludeDic(String first, String token)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String NewDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String DestroyDic(String first, String cfg)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String PrintDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String MoveDic(String instance)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String ReadDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String AwakeDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String UpdateDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String ResetDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String LoginDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String FillDic(String spec)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String CompareDic(String param, String map)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String RegisterDic(String last)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String FindDic()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool SetupDic()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.SecurityCritical]
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        private void DisableDic(Object instance, UnhandledExceptionEventArgs col)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void VerifyDic(Object task, StartupEventArgs visitor)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SortDic(Window i, Utils.Styles.WindowChrome_Style.WindowKind cust)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void CheckDic()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCode]
        [STAThread]
        public static void ManageDic()
        {
            SetterPredicateRule app = new SetterPredicateRule();
            app.CheckDic();
            app.Run();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public SetterPredicateRule()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static SetterPredicateRule()
        {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
    }
}
