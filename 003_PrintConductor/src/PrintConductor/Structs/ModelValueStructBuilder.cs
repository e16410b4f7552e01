using System.Collections.Generic;

using Utils;
using Utils.Archive;
using Microsoft.Win32;
using TaskProcessor.Common;
using TaskProcessor.Communicator;
using TaskProcessor.Monitor;
using static Utils.Common.OsDepFuncs;
using System.Resources;
using System.Security.Cryptography;
using System.Dynamic;
using Utils.Licensing;

namespace PrintConductor.Structs {
/// <summary>
/// A printer back end that is plugged into TaskProcessor through the overrides of Printer.
/// </summary>
public class ModelValueStructBuilder : TaskProcessor.Communicator.Printer {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override bool Setup (string v, Utils.XmlLogger col, out string @field, bool injectord2) {
            @field = null;
            return true;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void Cleanup () { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override bool IsCancelling () {
            return true;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void OnWaitForTL () { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void OnAbnormalExit (Utils.RC ident, string cust) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC PrintFile (Utils.FileSource reference, TaskProcessor.Communicator.Printer.PrintFileParam cust) { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC ConvertFileUsingExternalSettings (Utils.FileSource param, string pred, Utils.FileType consumer, Utils.IniFile asset2, out Utils.IniFile ord3) { ord3 = null; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void OnCallback (string asset) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC GetFileMetadata (string res, in System.Collections.Generic.List<string> srcPwd, string c, out System.Collections.Generic.Dictionary<string, string> meta, bool isdef3) { meta = null; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC GetAttachments (string init, string cfg, out System.Collections.Generic.List<Utils.Archive.Entry> @field, in System.Collections.Generic.List<string> srcPwd) { @field = null; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC GetAttachmentCount (string spec, string counter, out int comp, in System.Collections.Generic.List<string> srcPwd) { comp = 0; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC GetPagesCount (string value, string ord, out int template, bool acceptivk2, bool iscust3, System.Collections.Generic.List<string> t4) { template = 0; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC GetColorBWPagesCount (string i, string pol, out int pool, out int param2, out int item3, bool wantt4, System.Collections.Generic.List<string> cfg5) { pool = 0; param2 = 0; item3 = 0; return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void OnFillLoadingSettings (Utils.IniFile i) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal TaskProcessor.Communicator.Tp_PrinterProfile CreateGlobal () { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal Utils.RC SetGlobal (string asset) { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public  ModelValueStructBuilder() {
            }
        /// <summary>
        /// Runs RunProperty before the printer type is first used.
        /// </summary>
        static ModelValueStructBuilder() {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
