/*
 * Holds application-wide settings with their defaults, and is reached through
 * RequestModelVisitor.m_RoleComparator. The embedded print engine instance is shared: the startup
 * code loads communicator settings into it, and PatchUtils reads its print settings. The two
 * static helpers turn a folder template into a real path and give localized names for summary
 * modes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Windows.Threading;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using System.Security;
using System.Timers;

using PrintConductor.Visitors;
using PrintConductor.Messages;
using TaskProcessor.Communicator;
using PrintConductor.Common;
using PrintConductor.Dictionaries;
namespace PrintConductor.Consumers
{
	internal partial class HelperComparator
	{
		/// <summary>
		/// Each member has an explicit, non-contiguous value. Changing a number changes what any
		/// integer conversion of this enum maps to.
		/// </summary>
		internal enum OLEROLE
		{
			Copies = 0,
			PageRange = 3,
			PaperSource = 4,
			PaperSize = 6,
			ScaleMode = 7,
			PrinterProfile = 11
		}

		internal enum PsFieldStatusEnum
		{
			Summary,
			SummaryWithoutPages,
			PerFolder
		}

		internal enum SpecialAttr
		{
			/// <summary>
			/// None is -1 and is the default of m_PrototypeComparator.
			/// </summary>
			History = 0,
			None = -1
		}

		/// <summary>
		/// This print engine is created with ABC on, OCR off, and the listed defaults. At startup,
		/// TagContainer.ValidateProperty receives this instance.
		/// </summary>
		internal ErrorComparator _InstanceComparator = new ErrorComparator
		{
			useABC = true,
			useOCR = false,
			Def_ShowTaskListTimeout = true,
			Def_RecurseSubfolders = true
		};

		internal readonly PrinterLoadBalancing _StatusComparator = new PrinterLoadBalancing();

		internal readonly Tp_Sublist _InterceptorComparator = new Tp_Sublist();

		/// <summary>
		/// A unique collection built with a ListenerModelVisitor passed to its constructor.
		/// </summary>
		internal ObservableUniqueCollection<AccountContainer> codeComparator = new ObservableUniqueCollection<AccountContainer>(new ListenerModelVisitor());

		/// <summary>
		/// When true, startup closes this process if another instance is already running.
		/// </summary>
		internal bool descriptorComparator = true;

		internal bool invocationComparator = true;

		internal System.DateTime _ImporterComparator = System.DateTime.MinValue;

		internal bool composerComparator = true;

		internal bool m_ClassComparator = true;

		internal bool attributeComparator = true;

		/// <summary>
		/// When false, RequestModelVisitor.ComputeProperty cuts the "?utm_" query off every link it
		/// builds.
		/// </summary>
		internal bool _ValueComparator = true;

		internal bool m_AccountComparator = true;

		internal bool indexerComparator = true;

		internal bool _CustomerComparator = true;

		/// <summary>
		/// Starts at -1 rather than a valid index.
		/// </summary>
		internal int parserComparator = -1;

		internal ParamsContainerDic stubComparator = new ParamsContainerDic();

		internal List<string> _ReaderComparator = new List<string>();

		internal SpecialAttr m_PrototypeComparator = SpecialAttr.None;

		/// <summary>
		/// A folder template with an environment variable and an %APPNAME% placeholder. DefineUtils
		/// turns it into a path.
		/// </summary>
		internal string _FactoryComparator = "%USERPROFILE%\\Downloads\\%APPNAME%";

		internal bool rulesComparator = true;

		internal bool _AnnotationComparator = true;

		internal bool _InfoComparator = true;

		internal int _TaskComparator = 1;

		internal readonly PrEdSettings containerModel = new PrEdSettings();

		/// <summary>
		/// The default file mask, "*.*", matches every name containing a dot.
		/// </summary>
		internal string m_ModelModel = "*.*";

		internal List<string> m_BaseModel = new List<string>();

		internal bool m_ReponseComparator;

		internal bool _DatabaseComparator;

		internal bool m_ClientComparator;

		internal bool mapperComparator;

		internal bool _VisitorComparator;

		internal int ruleComparator;

		internal bool decoratorComparator;

		internal bool m_IdentifierComparator;

		internal bool iteratorComparator;

		internal bool _ServiceComparator;

		internal bool _MerchantComparator;

		internal bool _DefinitionComparator;

		internal List<string> publisherComparator;

		internal List<int> paramsComparator;

		internal bool _MockComparator;

		internal string _QueueComparator;

		internal bool _ExporterComparator;

		internal List<FileListColumn> _SerializerComparator;

		internal List<FileListColumn> filterComparator;

		internal List<string> _ProxyComparator;

		internal List<AdditionalItemsOnCommonTab> _SystemComparator;

		internal List<FileListColumn> m_ProducerComparator;

		internal IniFile m_ConsumerComparator;

		internal string m_ManagerComparator;

		internal string methodComparator;

		internal string _BroadcasterComparator;

		internal string candidateComparator;

		internal string _WrapperComparator;

		internal string _ProductComparator;

		internal double _WriterComparator;

		internal double tagComparator;

		internal double _TestsComparator;

		internal double procComparator;

		internal int threadModel;

		internal int m_ComparatorModel;

		internal int m_WatcherModel;

		internal AdapterModelVisitor issuerModel;

		internal JSError exceptionModel;

		internal PsFieldStatusEnum algoModel;

		internal static string DefineUtils(string def)
		{
			// Environment variables are expanded first. Unknown names such as %APPNAME% are left
			// as written, and the case-insensitive Replace then fills in the application name. The
			// default template becomes the user's Downloads folder plus a subfolder with the
			// application name.
			return StringExtensions.Replace(Environment.ExpandEnvironmentVariables(def), "%APPNAME%", "Print Conductor", StringComparison.InvariantCultureIgnoreCase);
		}

		internal static string CloneUtils(PsFieldStatusEnum res)
		{
			switch (res)
			{
				// Any value outside the three named modes falls back to its enum name, which is
				// not localized.
				default:
					return res.ToString();
				case PsFieldStatusEnum.Summary:
					return Utils.Localization.T._("Summary");
				case PsFieldStatusEnum.SummaryWithoutPages:
					return Utils.Localization.T._("Summary without pages");
				case PsFieldStatusEnum.PerFolder:
					return Utils.Localization.T._("Summary on each folder");
			}
		}
	}
}
