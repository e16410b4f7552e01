using System.Collections.Generic;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;
using TaskProcessor.Communicator;
using Utils;
using Utils.Archive;

namespace PrintConductor.Wrappers
{
    public class FieldClient : Printer
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Setup(string v, XmlLogger visitor, bool isc) => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override bool IsCancelling() => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnWaitForTL()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnAbnormalExit(string last)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode PrintFile(
            string param,
            string caller,
            Printer.PrintFileParam filter = null)
        {
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnCallback(string spec)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode GetFileMetadata(
            string ident,
            in List<string> srcPwd,
            string consumer,
            out Dictionary<string, string> col2)
        {
            col2 = null;
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode GetAttachments(
            string fileName,
            out List<Entry> ivk,
            in List<string> srcPwd)
        {
            ivk = null;
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode GetPagesCount(
            string item,
            string cust,
            out int template,
            bool istask2,
            List<string> map3)
        {
            template = 0;
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode GetColorBWPagesCount(
            string info,
            string cont,
            out int rule,
            out int token2,
            out int spec3,
            bool overridelast4,
            List<string> first5)
        {
            rule = 0;
            token2 = 0;
            spec3 = 0;
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public FieldClient()
        {
        }

        static FieldClient()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
