using System;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Security.Policy;
using TaskProcessor.Monitor;
using TaskProcessor.Monitor.Checker;
using Utils;
using Utils.Common;
using Utils.Controls;
using Utils.Definitions;
using Utils.Text;
using PrintConductor.Readers;
using System.Collections.Concurrent;
using System.Security.Permissions;

namespace Utils.Definitions {
public partial class ReaderImporterDef : AppLogger {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool VisitSchema (PrintConductor.Readers.Info item, out string vis, out string res) {
            vis = null;
            res = null;
            return true;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static bool PrintSchema (string reference, out string result, out ulong filter, out ulong spec2) {
            result = null;
            filter = 0;
            spec2 = 0;
            return true;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void CountSchema () { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void FindSchema (string item, bool verifyconnection = false) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void InvokeSchema (string var1) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void DisableSchema (PrintConductor.Readers.Info param) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void TestSchema (PrintConductor.Readers.Info var1, PrintConductor.Expressions.ObjectProxyExpression pol) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void AfterOpenNextLog (string var1) { }
        static ReaderImporterDef() {
            Records.IssuerHelperRecord.RunProperty();
        }
        [System.Serializable]
        private sealed partial class DescriptorSerializer
    {
        /// <summary>
        /// Both attribute methods accept any item and return true.
        /// </summary>
        internal bool UpdateAttribute(Controls.ItemBase item) { return true; }
        internal bool DeleteAttribute(Controls.ItemBase item) { return true; }

        /// <summary>
        /// The order is RunProperty, then ListProperty, then CreatorProxy.CompareEvent. The last
        /// call also forces CreatorProxy's own static constructor to run first, so both records
        /// calls run twice. A single instance is then built once during type initialization.
        /// </summary>
        static DescriptorSerializer()
        {
            Records.IssuerHelperRecord.RunProperty();
            Records.IssuerHelperRecord.ListProperty();
            Bridges.CreatorProxy.CompareEvent();
            m_WrapperSerializer = new DescriptorSerializer();
        }
    }
        private sealed class HelperImporterDic {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal bool NewAttribute (ProcId pid, string sect, int idx, TaskProcessor.Communicator.Tp_Base tpbase) {
                return true;
            }
            public HelperImporterDic() { }
            static HelperImporterDic() {
                Records.IssuerHelperRecord.RunProperty();
            }
        }
    }
}
