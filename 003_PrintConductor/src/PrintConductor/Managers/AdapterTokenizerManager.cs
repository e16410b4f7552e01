using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Windows;
using PrintConductor.Strategies;

namespace PrintConductor.Managers
{
    public class AdapterTokenizerManager
        : Application
    {
        internal const string Name = "Print Conductor";

        internal Utils.Win32.SingleAppInstance specificationThread;
        internal List<string> _ProcThread;
        internal string _ProcessModel;
        internal string tagModel;
        internal Utils.Templates.ObserverTagTemplate m_ModelModel;
        internal FieldConnectionStrategy m_DatabaseModel;
        private bool filterModel;
        private string InsertAttribute(int insert_REFERENCEAt = 12, int ord_size = 0, bool isfilter = true)
        {
            return null;
        }
        private string ReadAttribute(string def) {
            return null;
        }
        public string RunAttribute(string key, string map) {
            return null;
        }
        public static string MapAttribute() {
            return null;
        }
        public string PushAttribute(string def, string pred) {
            return null;
        }
        public string MoveAttribute() {
            return null;
        }
        public string CallAttribute(string setup) {
            return null;
        }
        public string ReflectAttribute() {
            return null;
        }
        public string ExcludeAttribute() {
            return null;
        }
        public string ChangeAttribute() {
            return null;
        }
        public string DisableAttribute() {
            return null;
        }
        public string InvokeAttribute() {
            return null;
        }
        public string AwakeAttribute(string item) {
            return null;
        }
        public string DestroyAttribute(string setup) {
            return null;
        }
        public string ValidateAttribute(string ident, string selection) {
            return null;
        }
        public string ManageAttribute() {
            return null;
        }
        public string VisitAttribute(string first) {
            return null;
        }
        public string RemoveAttribute(string init) {
            return null;
        }
        public string ConcatAttribute() {
            return null;
        }

        [SpecialName]
        internal bool PatchAttribute() => true;

        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]

        private void CustomizeAttribute (object                   task,
                                   UnhandledExceptionEventArgs cfg)
        {
        }

        private void NewAttribute (object                     i,
                              StartupEventArgs                 pol)
        {
        }

        public void ListAttribute (Window                 info,
                                    Utils.Styles.WindowChrome_Style.WindowKind                 attr)
        {
        }

        public static Utils.Templates.ParamTagTemplate AssetAttribute()
        {
            return null;
        }

        public bool VerifyAttribute (string item,
                                    bool                   appendmap,
                                    out string             pool)
        {
            if (m_DatabaseModel.singletonModel)
            {
                pool = null;

                return true;
            }

            pool = null;

            return true;
        }

        internal bool StopAttribute (string                  setup,
                                    bool issecond,
                                    out string filter)
        {
            filter = null;

            return true;
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void StartAttribute() {
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [STAThread]

        public static void CalculateAttribute() {
            PrintConductor.Managers.AdapterTokenizerManager a = new PrintConductor.Managers.AdapterTokenizerManager();
            a.StartAttribute();
            a.Run();
        }

        static AdapterTokenizerManager()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
