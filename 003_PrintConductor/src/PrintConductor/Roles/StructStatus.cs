/*
 * Holds one object's worth of working settings. The constructor is empty, so every value comes
 * from field initializers, and several of those copy the current RepositoryConfiguration.Default
 * and ManagerStatus.Default flags when the object is constructed. Nested enums give fixed numeric
 * codes for option kinds, summary styles and a partition type. Two static helpers take a string or
 * an IndexerReader value and return a string. The static constructor runs PrepareWatcher and then
 * DeleteWatcher before those initializers first execute.
 */
namespace PrintConductor.Roles
{
    using PrintConductor.Common;
    using PrintConductor.Composer;
    using PrintConductor.Rules;
    using System;
    using System.Collections.Generic;
    using Utils;

    internal partial class StructStatus
    {

        /// <summary>
        /// The values are explicit and have gaps (1, 2, 5 and 8 to 10 are unused), so any int
        /// conversion depends on these exact numbers. This is also the type handed to the
        /// PrEdSettings field below.
        /// </summary>
        internal enum TemplateReader
        {
            Copies = 0,
            PageRange = 3,
            PaperSource = 4,
            PaperSize = 6,
            ScaleMode = 7,
            PrinterProfile = 11
        }

        internal enum IndexerReader
        {
            Summary,
            SummaryWithoutPages,
            PerFolder,
        }

        /// <summary>
        /// None is -1, so History takes the implicit next value, 0. That makes
        /// default(ApplicationPartitionType) equal to History, not None, which is why
        /// interpreterStatus is set to None explicitly.
        /// </summary>
        internal enum ApplicationPartitionType
        {
            None = -1,
            History,
        }

        #region StructStatus members

        internal readonly PrinterLoadBalancing m_DefinitionStatus = PrinterLoadBalancing.Disabled;
        /// <summary>
        /// The collection is given a selector that reads each consumer's Profile.DispatcherName.
        /// </summary>
        internal ObservableUniqueCollection<Consumers.RegistryStubConsumer> m_InitializerStatus = new ObservableUniqueCollection<Consumers.RegistryStubConsumer>(t => t.Profile.DispatcherName);
        /// <summary>
        /// Instance initializers run on every construction, so these flags snapshot the settings
        /// values current at that moment; later changes to the settings are not seen here.
        /// </summary>
        internal Boolean m_TestsStatus = ManagerStatus.Default.TestMode;
        internal Boolean serverStatus = RepositoryConfiguration.Default.MuteMode;
        internal DateTime m_ContainerStatus;
        internal Boolean m_FacadeStatus;
        internal Boolean taskStatus = RepositoryConfiguration.Default.PreventSleeping;
        internal Boolean _ListenerStatus = RepositoryConfiguration.Default.StartPaused;
        internal Boolean m_PrinterStatus = RepositoryConfiguration.Default.ProcessOnExit;
        internal Boolean valStatus = RepositoryConfiguration.Default.MinimizeOnStart;
        internal Boolean m_ProxyStatus = RepositoryConfiguration.Default.ShowMalformed;
        internal Boolean codeStatus;
        internal Boolean _StateStatus;
        internal Boolean _HelperStatus;
        internal Boolean getterStatus;
        internal Boolean adapterStatus;
        internal Boolean producerStatus;
        internal Boolean annotationStatus;
        internal Boolean _CollectionStatus;
        internal Boolean m_InvocationStatus;
        internal Boolean m_ClassStatus;
        internal Boolean _MapperStatus;
        internal Boolean mockStatus;
        internal Boolean accountStatus;
        internal Boolean m_InstanceStatus;
        internal Boolean _RepositoryStatus;
        internal Boolean _ProcessStatus;
        internal Double requestStatus;
        /// <summary>
        /// The explicit 0 matches the default value; paramsStatus and the Double fields also start
        /// at 0.
        /// </summary>
        internal Int32 _ComposerStatus = 0;
        internal Double expressionStatus;
        internal Double messageStatus;
        internal Double _BroadcasterStatus;
        internal Int32 m_DispatcherStatus = 0;
        internal Int32 m_ResolverStatus = 0;
        internal Int32 m_TokenizerStatus = 0;
        /// <summary>
        /// The object initializer sets Default to 23 after the PrEdSettings constructor has already
        /// run with the TemplateReader type.
        /// </summary>
        internal readonly Utils.Controls.PrEdSettings m_AuthenticationStatus = new Utils.Controls.PrEdSettings(typeof(StructStatus.TemplateReader)) { Default = 23 };
        internal Int32 paramsStatus;
        /// <summary>
        /// String fields start as null, not as empty strings.
        /// </summary>
        internal String writerStatus;
        internal String m_ContextStatus;
        internal String _PropertyStatus;
        internal String registryStatus;
        internal String _WrapperStatus;
        internal String setterStatus;
        internal String _ThreadStatus;
        internal String ruleStatus;
        internal String clientStatus;
        /// <summary>
        /// The lists start empty rather than null, but they are not readonly and can be replaced.
        /// </summary>
        internal List<String> m_SerializerStatus = new List<String>();
        internal List<String> _FactoryStatus = new List<String>();
        internal List<String> databaseStatus = new List<String>();
        internal List<String> rulesStatus = new List<String>();
        internal List<AccountPredicateRule> m_VisitorStatus = new List<AccountPredicateRule>();
        internal List<AccountPredicateRule> _ParameterStatus = new List<AccountPredicateRule>();
        internal List<AccountPredicateRule> exceptionStatus = new List<AccountPredicateRule>();
        internal List<AdditionalItemsOnCommonTab> _CreatorStatus = new List<AdditionalItemsOnCommonTab>();
        internal List<Int32> _AlgoStatus = new List<Int32>();
        internal StructStatus.ApplicationPartitionType interpreterStatus = StructStatus.ApplicationPartitionType.None;
        internal StructStatus.ToleranceType _IssuerStatus = ToleranceType.Disabled;
        internal StructStatus.OperationAction m_SingletonStatus = OperationAction.Show;
        internal StructStatus.IndexerReader m_PrototypeStatus = StructStatus.IndexerReader.PerFolder;
        internal ProcessAdvisor m_PageStatus;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static String RemoveDic(String item)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static String SearchDic(StructStatus.IndexerReader init)
        {
            return null;
        }

        /// <summary>
        /// Empty, because all state comes from the field initializers above, which run before this
        /// body.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public StructStatus()
        {
        }

        /// <summary>
        /// Runs once, before the first instance's field initializers read the settings Defaults.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static StructStatus()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }

        #endregion
    }
}
