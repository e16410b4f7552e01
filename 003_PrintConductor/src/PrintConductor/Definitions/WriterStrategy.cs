/*
 * Holds the application's settings and runtime state as internal fields with their starting
 * values, plus helpers that expand the output-folder template and turn a summary mode into a
 * localized label. IssuerStatusSchema keeps one instance. Its startup passes m_DefinitionStrategy
 * to InstantiateInstance and reads _FactoryStrategy for the single-instance check. Its HandleValue
 * reads m_RuleStrategy to decide whether links keep their query.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Definitions
{
    partial class WriterStrategy
    {
        internal bool m_ObserverStrategy = false;
        internal bool m_ServiceStrategy = false;
        internal bool m_MerchantStrategy = false;
        internal bool workerStrategy = false;
        internal bool _StubStrategy = false;
        internal int _PredicateStrategy = 0;
        internal bool m_ValStrategy = false;
        internal bool m_PoolStrategy = false;
        internal bool producerStrategy = false;
        internal bool accountStrategy = false;
        internal bool m_PrototypeStrategy = false;
        internal bool composerStrategy = false;

        internal List<string> _CollectionStrategy;

        internal List<int> databaseStrategy;
        internal bool m_GlobalStrategy = false;
        internal String _TestsStrategy;

        /// <summary>
        /// Starts from these fixed defaults, including a 15-minute response timeout;
        /// IssuerStatusSchema startup hands this object to InstantiateInstance.
        /// </summary>
        internal PublisherStrategy m_DefinitionStrategy = new PublisherStrategy()
        {
            useABC = true,
            useOCR = false,
            
            Def_ShowTaskListTimeout = true,
            Def_RecurseSubfolders = true,
            Def_ResponseTimeout_minutes = 15
        };

        internal bool managerStrategy;

        internal List<PrintConductor.Classes.Mapping> m_RulesStrategy;

        internal List<PrintConductor.Classes.Mapping> m_ContainerStrategy;

        internal List<string> m_ProcessStrategy;

        internal List<AdditionalItemsOnCommonTab> m_StateStrategy;

        internal List<PrintConductor.Classes.Mapping> annotationStrategy;


        /// <summary>
        /// readonly fixes only the reference; the object's own state can still change.
        /// </summary>
        internal readonly PrinterLoadBalancing m_ComparatorStrategy = new PrinterLoadBalancing();

        internal IniFile _PrinterStrategy;

        #region Misc
        /// <summary>
        /// Members carry explicit, non-consecutive values, so any integer cast to SettingKind must
        /// use these numbers, not member positions.
        /// </summary>
        internal enum SettingKind { Copies = 0, PageRange = 3, PaperSource = 4, PaperSize = 6, ScaleMode = 7, CustomText = 9, PrinterProfile = 11};
        #endregion Misc


        #region Visual

        internal readonly TaskProcessor.Communicator.Tp_Sublist initializerStrategy = new TaskProcessor.Communicator.Tp_Sublist();

        internal Utils.ObservableUniqueCollection<PrintConductor.Common.VisitorWrapper> m_SerializerStrategy = new ObservableUniqueCollection<PrintConductor.Common.VisitorWrapper>(new PrintConductor.Serialization.InterpreterStrategy());

        #endregion Visual

        #region MiscGlobals
        internal String m_ObjectStrategy;
        internal String m_BridgeStrategy;
        internal String _ConsumerStrategy;
        internal String procStrategy;
        internal String _WrapperImporter;
        internal String m_StrategyImporter;
        internal double _StatusImporter;
        internal double methodImporter;
        internal double _InterpreterImporter;
        internal double singletonImporter;
        internal int _RegImporter;
        internal int _ValueImporter;
        internal int _TagImporter;
        internal AsyncResultType modelImporter;
        internal TaskCompatibility m_ExceptionImporter;

        internal bool _FactoryStrategy = true;
        internal bool listenerStrategy = true;
        /// <summary>
        /// DateTime.MinValue is the starting value until a time is assigned.
        /// </summary>
        internal DateTime mockStrategy = DateTime.MinValue;
        #endregion MiscGlobals


        internal bool _StructStrategy = true;

        internal bool m_ServerStrategy = true;
        internal bool m_ClassStrategy = true;
        internal bool m_RuleStrategy = true;
        internal bool _IssuerStrategy = true;
        internal bool _VisitorStrategy = true;
        internal bool _AdapterStrategy = true;

        internal int m_MessageStrategy = -1;


        internal PrintConductor.Structs.PreviewPaneOptions _MapperStrategy = new PrintConductor.Structs.PreviewPaneOptions();
        internal List<string> m_ParamsStrategy = new List<string>();
        internal RequestTrigger _IndexerStrategy = RequestTrigger.None;
        /// <summary>
        /// None is -1, so it stays distinct from History, which shares 0 with an unset int.
        /// </summary>
        internal enum RequestTrigger
        {
            None = -1,
            History = 0,
        }

        /// <summary>
        /// Template with environment-variable and %APPNAME% placeholders; it needs CompareValue
        /// before use as a path.
        /// </summary>
        internal String _ConnectionStrategy = "%USERPROFILE%\\Downloads\\%APPNAME%";
        /// <summary>
        /// Expands environment variables first, then replaces %APPNAME% with the application name,
        /// ignoring case. ExpandEnvironmentVariables leaves names it cannot resolve as written, so
        /// %APPNAME% reaches the Replace unless the environment defines it. The default template
        /// thus becomes the user profile path, then \Downloads\, then the application name.
        /// </summary>
        internal static String CompareValue(String ident)
        {
            return System.Environment.ExpandEnvironmentVariables(ident).Replace("%APPNAME%", "Print Conductor", StringComparison.InvariantCultureIgnoreCase);
        }

        internal enum ExternalConnectionValues
        {
            Summary = 0,
            SummaryWithoutPages = 1,
            PerFolder = 2
        }

        /// <summary>
        /// Each named mode gets a localized label through T._; any other value, such as
        /// (ExternalConnectionValues)5, falls out of the switch and is returned as its number, "5".
        /// </summary>
        internal static String DisableValue(ExternalConnectionValues config)
        {
            switch (config)
            {
                case ExternalConnectionValues.SummaryWithoutPages: return T._("Summary without pages");
                case ExternalConnectionValues.Summary: return T._("Summary");
                case ExternalConnectionValues.PerFolder: return T._("Summary on each folder");
            }

            return String.Format("{0}", config);
        }

        internal ExternalConnectionValues roleImporter;
        internal bool m_RepositoryStrategy = true;
        internal bool _SchemaStrategy = true;
        internal bool m_MappingImporter = true;
        internal int m_ImporterImporter = 1;

        internal readonly PrEdSettings _InstanceImporter = new PrEdSettings();


        /// <summary>
        /// "*.*" is the usual wildcard pattern that matches every file name.
        /// </summary>
        internal String _AdvisorImporter = "*.*";
        internal List<String> _AuthenticationImporter = new List<string>();
    }
}
