/*
 * Holds a plain record of public fields with no behavior of its own. It links a
 * RepositoryStubConsumer, two nested RegistryStubConsumer types, and several counters and
 * timestamps. Its only logic is a static constructor that runs the repository watcher calls.
 */
using System;
using System.Printing;
using Utils;

namespace PrintConductor.Common
{
    public class ConnectionStub
    {
        /// <summary>
        /// Runs once, before the type is first used; PrepareWatcher is always called before
        /// DeleteWatcher.
        /// </summary>
        static ConnectionStub()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        
        public string _PoolStub;
        public string m_StructStub;
        public Int32 m_InterceptorStub;
        public Int32 definitionStub;
        public Int64 _ParserStub;
        public DateTime _InitializerStub;
        public RC m_TestsStub;
        public Int32 _ServerStub;
        public DateTime m_ContainerStub;
        public PrintConductor.Consumers.RepositoryStubConsumer _FacadeStub;

        public Int32 m_ValStub;
        public Int32 m_TaskStub;
        public Boolean listenerStub;
        /// <summary>
        /// Nullable, unlike the other DateTime fields, so it starts as null rather than
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? _PrinterStub;

        public PrintConductor.Consumers.RegistryStubConsumer.AccountPolicyName _ProcessStub;
        public PrintConductor.Consumers.RegistryStubConsumer.Status codeStub;
    }
}
