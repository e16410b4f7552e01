/*
 * Holds a broad set of flags, counters, strings and lists as internal fields that other classes in
 * the assembly read and write directly, plus three enums. AdapterTokenizerManager keeps an
 * instance in m_DatabaseModel and checks singletonModel in VerifyAttribute. The static constructor
 * calls TestThreadConsumer.ConnectImporter once before the type is first used.
 */
using System.Collections.Generic;
using Utils.Consumers;
using Utils.Controls;

namespace PrintConductor.Strategies
{
    internal partial class FieldConnectionStrategy
    {
        /// <summary>
        /// Because it is readonly, it can only be assigned in an initializer or constructor, but
        /// the object it refers to can still change.
        /// </summary>
        internal readonly Utils.PrinterLoadBalancing m_TokenizerModel;
        internal Utils.ObservableUniqueCollection<TestsConnectionStrategy> _DicModel;
        internal bool m_ValueModel;
        internal bool m_ResolverModel;
        internal bool m_AuthenticationModel;
        internal bool _ContextModel;
        internal bool m_InitializerModel;
        internal bool m_ConnectionModel;
        internal bool _ImporterModel;
        internal bool m_ParameterModel;
        internal bool m_RequestModel;
        internal bool m_PolicyModel;
        internal bool mappingModel;
        internal bool m_DecoratorModel;
        internal int _EventModel;
        internal bool m_StatusModel;
        internal bool m_AccountModel;
        internal bool m_QueueModel;
        internal bool _GetterModel;
        internal bool interpreterModel;
        internal bool testsModel;
        internal bool m_FieldModel;
        internal bool _TaskModel;
        internal bool stubModel;
        /// <summary>
        /// AdapterTokenizerManager.VerifyAttribute reads this flag to choose its branch.
        /// </summary>
        internal bool singletonModel;
        internal bool _IdentifierModel;
        internal List<string> writerModel;
        internal List<int> m_ErrorModel;
        internal bool baseModel;
        internal string m_WatcherModel;
        internal bool serverModel;
        internal int m_ReponseModel;
        internal List<Records.Service> issuerModel;
        internal List<Records.Service> _ComparatorModel;
        internal List<string> _RefModel;
        internal List<AdditionalItemsOnCommonTab> _CallbackModel;
        internal Utils.Messages.ProcessTagMessage _ParamsModel;
        /// <summary>
        /// The readonly reference is fixed after construction, but items can still be added to or
        /// removed from the list.
        /// </summary>
        internal readonly List<string> descriptorModel;
        internal List<Records.Service> _BroadcasterModel;
        /// <summary>
        /// If left unassigned, this holds the enum's zero value, History, not None.
        /// </summary>
        internal DefragGrbit _RoleModel;
        internal string _AdvisorModel;
        internal bool m_ExpressionModel;
        internal int m_CustomerModel;
        internal string m_ProducerModel;
        internal string _WrapperModel;
        internal string _ExporterModel;
        internal bool m_RegModel;
        internal string setterModel;
        internal bool listenerModel;
        internal string _ProccesorModel;
        internal string printerModel;
        internal int m_InfoModel;
        internal double m_MockModel;
        internal double _RuleModel;
        internal double clientModel;
        internal double m_UtilsModel;
        internal int m_SystemModel;
        internal readonly PrEdSettings m_IteratorModel;
        internal int _HelperModel;
        internal string _CollectionModel;
        internal int schemaModel;
        internal Predicate m_FacadeModel;
        internal JournalEntryPosition _CodeModel;
        internal Sku _AttrModel;
        internal WorkspaceEventSource _InvocationModel;

        internal static string ResolveAttribute(string param)
        {
            return null;
        }

        internal static string UpdateAttribute(WorkspaceEventSource res)
        {
            return null;
        }

        static FieldConnectionStrategy()
        {
            // Runs once per application domain, before the type is first accessed.
            TestThreadConsumer.ConnectImporter();
        }

        /// <summary>
        /// History takes the implicit value 0 and None is pinned to -1, so default(DefragGrbit) is
        /// History.
        /// </summary>
        internal enum DefragGrbit
        {
            History,
            None = -1
        }

        /// <summary>
        /// The explicit values leave gaps, and a member without a value takes the previous value
        /// plus one: DuplexMode is 1, PaperSource is 4 and ScaleMode is 7. Casting 2, 5, 8, 10 or
        /// 12 to this enum yields values with no name.
        /// </summary>
        internal enum IndentStyle
        {
            Copies,
            DuplexMode,
            PageRange = 3,
            PaperSource,
            PaperSize = 6,
            ScaleMode,
            CustomText = 9,
            PrinterProfile = 11,
            Collation = 13
        }

        /// <summary>
        /// The members take the implicit values 0, 1 and 2 in declared order.
        /// </summary>
        internal enum WorkspaceEventSource
        {
            Summary,
            SummaryWithoutPages,
            PerFolder
        }
    }
}
