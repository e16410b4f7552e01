/*
 * Settings holder for print options such as paper tray, paper size, scaling, collation, duplex,
 * orientation and color mode, plus two lookup dictionaries. Its static constructor calls
 * ConnectImporter before first use. The IniFile helpers return null or do nothing, and IsDefault
 * always reports true, so callers cannot tell a filled object from an empty one through them.
 */
using Utils.Consumers;
using PrintConductor.Strategies;
using PrintConductor.Specifications;
using System.Collections.Generic;
using Utils;
using Utils.Manager;
using System.Runtime.InteropServices;

namespace Utils.Classes
{
    public class WatcherModelClass
    {
        public int _ResolverThread;
        public string attributeThread;
        public SourceTrayId authenticationThread;
        public Dictionary<string, int> _ContextThread;
        public PaperSizeId _InitializerThread;
        public ScaleMode m_ConnectionThread;
        public int m_ImporterThread;
        public CollationMode m_ParameterThread;
        public DuplexMode requestThread;
        public PageOrientation policyThread;
        public PrinterColorMode m_MappingThread;
        public string m_DecoratorThread;
        public Dictionary<int, string> eventThread;
        public TaskConnectionStrategy m_StatusThread;

        public WatcherModelClass() { }

        static WatcherModelClass()
        {
            TestThreadConsumer.ConnectImporter();
        }

        /// <summary>
        /// Only Both is declared, with value 2; an unset m_StatusThread holds 0, which matches no
        /// named member.
        /// </summary>
        public enum TaskConnectionStrategy
        {

            Both = 2,
        }

        [StructLayout(LayoutKind.Auto)]
        private struct CallbackModelClass
        {
            public List<int> _DecoratorProxy;
        }

        /// <summary>
        /// Returns null for any argument, so callers get no IniFile from it.
        /// </summary>
        public IniFile CustomizeDic(string def) => null;

        public void NewDic(string i, IniFile cust) { }

        internal WatcherModelClass ListDic() => null;

        internal void AssetDic(WatcherModelClass config) { }

        internal bool IsDefault() => true;
        /// <summary>
        /// Returns true without reading either argument, even though visitor is passed by ref.
        /// </summary>
        private static bool VerifyDic(FieldConnectionStrategy.IndentStyle instance, ref CallbackModelClass visitor) => true;
    }
}
