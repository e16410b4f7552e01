/*
 * Plain data holder of public fields, including a WatcherModelClass reference and two MSGFLT
 * values; the class itself never reads or writes them, so callers fill them directly.
 */
using Utils.Consumers;

namespace Utils.Classes
{
    public class BaseModelClass
    {
        public string containerTag;
        public string m_MethodTag;
        public int m_RecordTag;
        public int _ParserTag;
        public long m_DefinitionTag;
        public RC procTag;
        public int processThread;
        public WatcherModelClass m_ThreadThread;
        public int _ModelThread;
        public int m_DatabaseThread;
        public StatusDatabase.MSGFLT m_FilterThread;
        public bool _ProxyThread;
        public StatusDatabase.MSGFLT rulesThread;
        public PrintConductor.Strategies.TestsConnectionStrategy.CommonLookupOptions dicThread;
        public PrintConductor.Strategies.TestsConnectionStrategy.Status _ValueThread;

        /// <summary>
        /// Runs once, before the first instance is created or any static member is used, so
        /// ConnectImporter has been called before any field can be set.
        /// </summary>
        static BaseModelClass()
        {
            TestThreadConsumer.ConnectImporter();
        }
    }
}
