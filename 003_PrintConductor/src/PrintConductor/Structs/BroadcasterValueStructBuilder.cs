/*
 * Holds a large set of internal, mostly mutable settings fields (flags, counts, strings, doubles,
 * lists and references), together with three enums that type some of them. No method here reads or
 * writes those fields. The empty constructor leaves every field at its default: false, 0, 0.0 or
 * null, and each enum field at its zero member.
 */
using System.Collections.Generic;
using System.Windows;
using Utils;
using Utils.Controls;
using Utils.Windows;
using PrintConductor.Exporters;
using PrintConductor.Factories;
using PrintConductor.Expressions;
using PrintConductor.Resolver;

namespace PrintConductor.Structs {
	internal partial class BroadcasterValueStructBuilder {

		/// <summary>
		/// None is -1, not 0, so a newly constructed builder has _ParserRule set to History; code
		/// that means "none" must assign None explicitly.
		/// </summary>
		internal enum HtmlPublishWebBrowserSupportValues {
			History = 0,
			None = -1
		}
		internal enum NodeShutdownReason : int {
			Summary = 0,
			SummaryWithoutPages = 1,
			PerFolder = 2
		}
		/// <summary>
		/// The values skip 2, 5, 8, 10 and 12; casting one of those ints to this type gives an
		/// unnamed value, for which Enum.IsDefined returns false and ToString returns the number.
		/// </summary>
		internal enum RecycleLimitNotificationFrequency : int {
			Copies = 0,
			DuplexMode = 1,
			PageRange = 3,
			PaperSource = 4,
			PaperSize = 6,
			ScaleMode = 7,
			CustomText = 9,
			PrinterProfile = 11,
			Collation = 13
		}

		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static string DisableGlobal(string def) {
			return null;
		}
		/// <summary>
		/// Returns null for every NodeShutdownReason, including PerFolder (2); DisableGlobal
		/// likewise returns null for any string.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static string TestGlobal(NodeShutdownReason var1) {
			return null;
		}

		/// <summary>
		/// Readonly, so it can be set only during construction; the empty constructor sets nothing,
		/// so it stays null.
		/// </summary>
		internal readonly PrinterLoadBalancing schemaRule;

		internal ObservableUniqueCollection<ObjectProxyExpression> policyRule;
		internal bool _InvocationRule;
		internal bool _ParamRule;
		internal bool propertyRule;
		internal bool _InterpreterRule;
		internal bool _SystemRule;
		internal bool _ProducerRule;
		internal bool bridgeRule;
		internal bool poolRule;
		internal bool m_TestsRule;
		internal bool facadeRule;
		internal bool rulesRule;
		internal bool _ParameterRule;
		internal int _SpecificationRule;
		internal bool _ClientRule;
		internal bool _ItemRule;
		internal bool _InfoRule;
		internal bool m_StateRule;
		internal bool _ExpressionRule;
		internal bool m_ProductRule;
		internal bool _ConfigurationRule;
		internal bool _IndexerRule;
		internal bool reponseRule;
		internal bool _RequestRule;
		internal bool authenticationRule;
		internal List<string> m_PrinterRule;
		internal List<int> managerRule;
		internal bool m_ConfigRule;
		internal string taskRule;
		internal bool refRule;
		internal int m_ComposerRule;
		internal List<RefCollectionFactory> _MethodRule;
		internal List<RefCollectionFactory> m_StrategyRule;
		internal List<string> _GetterRule;
		internal List<AdditionalItemsOnCommonTab> _CustomerRule;
		internal ProducerValueResolver _ComparatorRule;
		/// <summary>
		/// Readonly reference: the list it points to can still change, but after construction the
		/// field cannot point to a different list.
		/// </summary>
		internal readonly List<string> _DescriptorRule;
		internal List<RefCollectionFactory> wrapperRule;
		internal HtmlPublishWebBrowserSupportValues _ParserRule;
		internal string _FilterRule;
		internal bool m_ServerRule;
		internal int setterRule;
		internal string merchantRule;
		internal string interceptorRule;
		internal string _MockRule;
		internal bool stubRule;
		internal string _AnnotationRule;
		internal bool eventRule;
		internal string m_ContainerRule;
		internal string m_ProcessRule;
		internal int _ParamsRule;
		internal string structRule;
		internal double m_UtilsRule;
		internal double _TokenizerRule;
		internal double _DecoratorRule;
		internal double regRule;
		internal int errorRule;
		internal readonly PrEdSettings codeRule;
		internal int _IssuerRule;
		internal string m_ExporterRule;
		internal int singletonRule;
		internal QueuePolicyExporter _MapperRule;
		internal SqmCAProjectLanguage _MessageRule;
		internal ReponseRuleWorker m_ListenerRule;
		/// <summary>
		/// Starts as Summary, the zero member, until something assigns it.
		/// </summary>
		internal NodeShutdownReason m_AccountRule;



		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public BroadcasterValueStructBuilder() {
		}

		static BroadcasterValueStructBuilder() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}		
	}
}
