/*
 * Groups settings for one target: an integer, two strings, and Utils values for source tray, paper
 * size, duplex mode, page orientation and color mode. QueryStruct and AssetStruct pair these
 * settings with a Utils.IniFile, while StartStruct and SetupStruct exchange another
 * DicMerchantProperty instance. QueryStruct and StartStruct return null, so callers must check
 * what they get back.
 */
using PrintConductor.Serialization;
using System.Runtime.CompilerServices;

namespace PrintConductor.Properties
{
    public class DicMerchantProperty
    {

        public int m_ProxyClient;

        public string _StructClient;

        public Utils.SourceTrayId _ValClient;

        public Utils.PaperSizeId _InstanceClient;

        public Utils.DuplexMode m_StatusClient;

        public Utils.PageOrientation _ExceptionClient;

        public Utils.PrinterColorMode _ErrorClient;

        public string m_ProducerClient;

        static DicMerchantProperty()
        {
            BroadcasterStruct.InterruptError();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DicMerchantProperty()
        {
        }

        /// <summary>
        /// Returns null for any spec, so a caller must check the result before reading from it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Utils.IniFile QueryStruct(string spec)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AssetStruct(string v, Utils.IniFile map)
        {
        }

        /// <summary>
        /// Returns null rather than a new instance. A caller that passes the result to SetupStruct
        /// hands it null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal DicMerchantProperty StartStruct()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetupStruct(DicMerchantProperty i)
        {
        }

    }
}
