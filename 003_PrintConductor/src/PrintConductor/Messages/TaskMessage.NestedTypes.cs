/*
 * Gives the window small helper routines and the nested helper types that the rest of the window
 * calls. The helpers do the following: set up the error/app-info object; wait on a background
 * settings check while keeping the UI responsive; restore saved printer properties one printer at
 * a time; format page counts; and switch toolbar buttons between compact and full layout. The
 * nested types cover several jobs: registry-backed rotating messages, counters and lists for a
 * summary report, and macro expansion for text templates. They also supply list comparers that
 * sort by one column or by several headers, small predicate and comparison targets, and a
 * recursive folder walk that fills the window's file list. Many helpers read fields of the
 * enclosing window such as config, mapping and m_Object, so those fields must be set before the
 * helpers are used.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Utils;
using Utils.Controls;

using PrintConductor.Common;
using PrintConductor.Visitors;
using Utils.Localization;

using PrintConductor.Consumers;
using TaskProcessor.Communicator;

namespace PrintConductor.Messages
{
	/// <summary>
	/// Логика взаимодействия для TaskMessage.xaml
	/// </summary>
	public partial class TaskMessage : System.Windows.Window, System.ComponentModel.INotifyPropertyChanged
	{
		#region Define model

		private void InitModel()
		{
			dic = new ErrorComparator();

			string err_msg;
			// The error text written to err_msg is not read afterwards; the trailing false is
			// passed through unchanged.
			dic.Setup("Print Conductor", config, out err_msg, false);

			// The app-info object logs through the same config object that the rest of the window
			// uses as its logger.
			dic.appInfo.log = config;
		}

		#endregion

		#region Calculate model

		private void CalculateModel()
		{
			AssetContainer();
		}

		#endregion

		#region Cancel model

		private bool CancelModel()
		{
			return CheckForUpdates(false);
		}

		#endregion

		#region Post model

		private void PostModel(int timeoutSeconds = 40)
		{
			// SortModel runs on the thread pool while the UI thread polls it, so the window keeps
			// handling messages during a slow printer-driver call.
			var task = Task.Run(() => SortModel());

			long ticksStart = DateTime.Now.Ticks;

			bool tooLong_flag = false;
			// Each poll waits at most 10 ms, then falls through to the timing checks and message
			// pumping below.
			while (!task.Wait(10))//we have to unblock UI always
			{
				// Elapsed time in seconds since the task started, e.g. 35,000,000 ticks gives 3.5
				// s.
				var fromStart = TimeSpan.FromTicks(DateTime.Now.Ticks - ticksStart).TotalSeconds;

				// Past the limit (40 s by default), the user is told the printer settings are
				// unreachable, and the stored printer name is blanked and saved so the same
				// printer is not used on the next start.
				if (fromStart > timeoutSeconds)
				{
					BusyIndicator_prg.Visibility = Visibility.Hidden;

					var printerName = mapping.GetString("Print", "PrinterName", "***Unknown***");
					string message = string.Format(T._(
						"Сannot access the printer settings due to a Windows error or a printer driver error.\n" +
						"Printer name: \"{0}\"\n\n{1} will shut down now."),
						printerName, "Print Conductor");
					RichMsgBox.Show(message, T._("Alert"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Error);
					m_Object.ps.PrinterName = "";
					mapping.Save();

					WriteContainer(message);
				}

				// The busy indicator appears only once the wait passes 3 s; tooLong_flag keeps it
				// from being set again on every 10 ms poll.
				if (!tooLong_flag && fromStart > 3)
				{
					tooLong_flag = true;
					BusyIndicator_prg.Visibility = Visibility.Visible;
					Func.DoEvents();
				}

				Win32.AppProcessMessages();
			}

			// Hides the indicator whichever way the loop ended.
			BusyIndicator_prg.Visibility = Visibility.Hidden;
		}

		#endregion

		#region Sort model

		private void SortModel()
		{
			VerifyContainer();
		}

		#endregion

		#region Patch model

		private async void PatchModel()
		{
			// Printers are restored one after another: each await finishes before the next loader
			// is created, and work runs off the UI thread.
			foreach (var item in _Ref)
			{
				// m_DescriptorWatcher starts as null, and CreateList fills it with problem text; a
				// false result means the restore failed.
				var loader = new InterceptorWatcher {
					codeWatcher = item,
					m_DescriptorWatcher = null
				};

				bool ok = await Task.Run(() => loader.CreateList());

				if (!ok)
					((IXLogger)config).Error($"Printer \"{item.Key}\" properties restore failed. {loader.m_DescriptorWatcher}");
				else
				{
					// The success record redirects output so the warning below is written through
					// it; RestoreOutput then puts the previous output back.
					var rec = config.RedirectOutputTo(config.NewRec_Info($"Printer \"{item.Key}\": the properties restored successfully"));

					if (!loader.m_DescriptorWatcher.IsNullOrEmpty())
						((IXLogger)config).Warning($"Some problems have been discovered:\n{loader.m_DescriptorWatcher}");

					config.RestoreOutput(rec);
				}
			}//foreach
		}

		#endregion

		#region Search model

		private void SearchModel(System.Windows.Window window)
		{
			_Dispatcher.CancelUtils(window, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
		}

		#endregion

		#region Define model

		private void DefineModel()
		{
			new Producer {
				Owner = this
			}.ShowDialog();
		}

		#endregion

		#region Clone model

		internal static int CloneModel(int pageCount, string range)
		{
			// A null, empty or "all" range means every page, so pageCount 12 with range "all"
			// gives 12; any other range is counted against pageCount by PageRangeWrapper.
			if (!range.IsNullOrEmpty() && range != "all")
			{
				return PageRangeWrapper.CalculateTotalPages(range, pageCount);
			}

			return pageCount;
		}

		#endregion

		#region Find model

		private bool FindModel()
		{
			// True only while the task state equals Printing.
			return ForgotWatcher() == StructModelVisitor.Printing;
		}

		#endregion

		#region Select model

		private bool SelectModel()
		{
			// Same check as FindModel: true only in the Printing state.
			return ForgotWatcher() == StructModelVisitor.Printing;
		}

		#endregion

		#region Reflect model

		internal static string ReflectModel(int pageCount)
		{
			// Only counts above 1 take the plural form, so 0 and 1 both give the singular text.
			if (pageCount > 1)
				return string.Format(T._("{0} pages"), pageCount);
			return string.Format(T._("{0} page"), pageCount);
		}

		#endregion

		#region Map model

		private void MapModel(IconButton item)
		{
			// Compact view uses 112×112 buttons and full view 144×144.
			var size = IsShortView ? 112 : 144;
			item.Width = size;
			item.Height = size;

			item.IconLocation = IsShortView ? IconButton.Location.LeftTop : IconButton.Location.Left;
			item.VerticalIconAlignment = IsShortView ? VerticalAlignment.Center : VerticalAlignment.Top;

			//saving the default margin
			if (item.Tag == null)
			{
				item.Tag = item.IconMargin;
			}

			item.IconMargin = IsShortView ? new Thickness(0) : (Thickness)item.Tag;
		}

		#endregion

		#region Logout model

		private void LogoutModel(IconButton button, string caption)
		{
			// Only buttons whose content is a TextBlock are changed; in compact view the caption
			// is cleared and the right padding of 8 is removed.
			if (button.Content is TextBlock tb)
			{
				tb.Text = IsShortView ? string.Empty : T._(caption);
				button.Padding = IsShortView ? new System.Windows.Thickness(0) : new System.Windows.Thickness(0, 0, 8, 0);
			}
		}

		#endregion

		#region Nested type: IssuerContainerMessage

		class IssuerContainerMessage
		{
			public string m_ReaderModel;

			public bool producerModel;
			/// <summary>
			/// Stays null until GetIndex first runs, after which every call returns the same cached
			/// value.
			/// </summary>
			int? index; //lazy, because creates subkey with RegistryHive.CurrentUser

			public List<Tuple<string, string>> m_ConsumerModel;

			public IssuerContainerMessage(string name, string subKey, string valueName)
			{
				m_ReaderModel = name;
				try
				{
					// The value is looked up in the current-user hive first and in the
					// local-machine hive only if it is absent there; any exception counts as
					// absent.
					producerModel = ValueExists(RegistryHive.CurrentUser, subKey, valueName);

					if (!producerModel)
					{
						producerModel = ValueExists(RegistryHive.LocalMachine, subKey, valueName);
					}
				}
				catch
				{
					producerModel = false;
				}
			}

			public IssuerContainerMessage(string name, RegistryHive hive, string subKey, string valueName)
			{
				m_ReaderModel = name;
				try
				{
					// Checks only the given hive, with the same rule that an exception means
					// absent.
					producerModel = ValueExists(hive, subKey, valueName);
				}
				catch
				{
					producerModel = false;
				}
			}

			bool ValueExists(RegistryHive hive, string subKey, string valueName)
			{
				// The value exists when the 32/64-bit registry read returns anything other than
				// null.
				var test = Win32.RegGetValue_32_64(hive, subKey, valueName, null);
				return test != null;
			}

			int GetIndex()
			{
				if (index != null)
					return index.Value;

				string name = m_ReaderModel + "-idx";

				//1) Reading from Registry

				try { index = (int)Registry.GetValue(Registry.CurrentUser + "\\SOFTWARE\\zenbeZo\\Print Conductor", name, 0); }
				catch { index = 0; }


				// Wraps a stored index past the end of the list back to 0, e.g. a stored 3 with
				// three entries gives 0.
				if (index > m_ConsumerModel.Count - 1)
					index = 0;

				//2) Write val+1 here, to have a new val on the next run

				try
				{
					// Stores index + 1 so the next run shows the following entry, e.g. index 2
					// writes 3, which wraps to 0 next time; the stored value can exceed the list
					// length because wrapping happens on read.
					Registry.SetValue(Registry.CurrentUser + "\\SOFTWARE\\zenbeZo\\Print Conductor", name,
						index + 1);
				}
				catch { }


				return index.Value;
			}

			/// <summary>
			/// Text and RemoveSingleton share the cached index, so both return parts of the same
			/// tuple; m_ConsumerModel must be assigned and hold at least one entry before either is
			/// read.
			/// </summary>
			public string Text => m_ConsumerModel[GetIndex()].Item1;

			public string RemoveSingleton() => m_ConsumerModel[GetIndex()].Item2;
		}

		/// <summary>
		/// Message сlass.
		/// </summary>
		public class FactoryModel
		{
			private DateTime date;
			private string message;

			/// <summary>
			/// Gets or sets message date.
			/// </summary>
			public DateTime Date
			{
				get { return date; }
				set { date = value; }
			}

			/// <summary>
			/// Gets or sets message.
			/// </summary>
			public string Message
			{
				get { return message; }
				set { message = value; }
			}
		}

		#endregion

		#region Nested type: ExceptionContainerMessage

		public class ExceptionContainerMessage
		{
			public int methodModel;
			public int broadcasterModel;
			public int _AnnotationModel;
			public int _CandidateModel;
			public int m_InfoModel;
			public int m_WrapperModel;
			public int productModel;
			public int taskModel;
			public int _WriterModel;
			public bool m_TagModel = false;

			public List<String> m_TestsModel = new List<String>();
			public List<Tuple<string, string>> procModel = new List<Tuple<string, string>>();
			public List<String> threadWatcher = new List<String>();
			public List<String> _ContainerWatcher = new List<String>();
			public List<String> comparatorWatcher = new List<String>();
			public List<Tuple<string, AppId>> _ModelWatcher = new List<Tuple<string, AppId>>();
			public List<String> watcherWatcher = new List<String>();
			public List<String> baseWatcher = new List<String>();
			public List<String> issuerWatcher = new List<String>();
			public HashSet<string> _ExceptionWatcher = new HashSet<string>();
			public HashSet<string> algoWatcher = new HashSet<string>();
			public HashSet<Tuple<string, AppId>> propertyWatcher = new HashSet<Tuple<string, AppId>>();

			public void ConcatList()
			{
				// The lists are rebuilt from the hash sets, so each entry appears once, in the
				// sets' enumeration order.
				threadWatcher = _ExceptionWatcher.ToList();
				_ModelWatcher = propertyWatcher.ToList();

				baseWatcher = algoWatcher.ToList();

				// Needs the main window to be a TaskMessage whose m_Object is a TaskInvoker;
				// otherwise the cast chain yields null and the call throws.
				var item = 	(((Application.Current.MainWindow as TaskMessage).m_Object) as TaskProcessor.Communicator.TaskInvoker).appInfo.GetAppInfo(AppId.MicrosoftNetFx4Client);
				// Set when the .NET Framework 4 Client Profile entry is present with a service
				// pack below 2; a missing entry leaves it false.
				m_TagModel = (item != null && item.servicePack < 2);
			}
		}

		#endregion

		#region Nested type: UtilsWatcher

		public class UtilsWatcher : MacrosExpander
		{
			string globalText = "";
			string printedDocumentsList = "";

			public string PrintList() { return globalText; }
			public void EnableList(string value) { globalText = value; }
			public string PrepareList() { return printedDocumentsList; }
			public void ChangeList(string value) { printedDocumentsList = value; }

			public UtilsWatcher()
			{
				// Routes every macro the expander meets to ExpandMacro.
				OnMacro = new Func<string, string[], string>(ExpandMacro);
			}

			string ExpandMacro(string macro, string[] args)
			{
				// Macro names are matched without regard to case, so "GlobalTxt" and "globaltxt"
				// are the same.
				string value = macro.ToLowerInvariant();
				switch (value)
				{
					case "globaltxt":
						{
							return PrintList();
						}
					case "sessiontxt":
						{
							return string.Format(T._("In this session {0} has automatically printed:"), "Print Conductor");
						}
					case "printeddocumentslist":
						{
							return PrepareList();
						}
					// Builds an HTML trial notice: {0} and {1} take the product name, and {2} is
					// the purchase link used as both the href and the visible text.
					case "advtxt":
						{
							return string.Format(T._(
								"<p><b>Thank you for using {0}!</b></p><br>\n" +
								"<p>Hello!</p><br>\n" +

								"<p>My name is Sam Taylor. I'm the product manager of {1} software.</p><br>\n" +

								"<p>I hope you enjoy using our program and it helps you in your daily tasks.</p><br>\n" +

								"<p>The trial version of {0} allows automatic document printing for testing and evaluation only. However, you can test it in " +
								"your office environment to see how it fits your business tasks. If you decide to continue using it in your company, please buy a " +
								"commercial licence for each user. Your purchase will help us to make {0} better!</p><br>\n" +

								"<p>Commercial version is available at:<br>\n" +
								"<a href=\"{2}\">{2}</a>\n" +
								"</p>"),
								"Print Conductor", "Print Conductor", RequestModelVisitor.RemoveProperty()
								);
						}
					default:
						{
							// Null is returned for any macro name not listed above.
							return null;
						}
				}
			}
		}

		#endregion

		#region Nested type: ValWatcher

		class ValWatcher : IComparer
		{
			readonly string uid;
			readonly ListSortDirection direction;

			public ValWatcher(string uid, ListSortDirection direction)
			{
				this.uid = uid;
				this.direction = direction;
			}

			int IComparer.Compare(object x, object y)
			{
				int result = 0;

				// Items that are not both AccountContainer compare as equal (0).
				if (x is AccountContainer o1)
				{
					if (y is AccountContainer o2)
					{
						// Descending order is produced by negating the ascending result, e.g. -1
						// becomes 1.
						result = InterruptComparator(uid, o1, o2, true);
						if (direction == ListSortDirection.Descending)
							result = -result;
					}
				}
				return result;
			}
		}

		#endregion

		#region Nested class: ConfigurationWatcher

		class ConfigurationWatcher : IComparer
		{
			#region Init comparator

			readonly List<GridViewColumnHeader> headers;
			public ConfigurationWatcher(List<GridViewColumnHeader> headers) { this.headers = headers; }

			#endregion

			int IComparer.Compare(object x, object y)
			{
				int result = 0;

				if (x is AccountContainer o1)
				{
					if (y is AccountContainer o2)
					{
						// Headers are tried in list order and the first non-zero result decides.
						// For example, if the first header ties (0) and the second, sorted
						// descending, gives -1, the result is 1.
						foreach (var header in headers)
						{
							// Every header's Tag must be a GridViewColumnTagData, or the cast
							// throws.
							result = InterruptComparator(((GridViewColumnTagData)header.Tag).Uid, o1, o2, false);

							if (((GridViewColumnTagData)header.Tag).Direction == ListSortDirection.Descending)
								result = -result;

							if (result != 0)
								break;
						}
					}
				}
				return result;
			}
		}

		#endregion

		#region Nested type: AlgoContainerMessage

		[Serializable]
		sealed class AlgoContainerMessage
		{
			/// <summary>
			/// A shared instance whose methods match the signatures of the static delegate fields
			/// below.
			/// </summary>
			public static readonly AlgoContainerMessage _CreatorWatcher = new AlgoContainerMessage();

			public static Comparison<Tuple<GridViewColumnHeader, bool>> observerWatcher;
			public static Func<string, bool> m_ConnectionWatcher;
			public static Func<string, string[], string> _ProcessWatcher;
			public static Func<FileListColumn, bool> _BridgeWatcher;
			public static Func<FileListColumn, string> workerWatcher;
			public static Func<FileListColumn, bool> m_SpecificationWatcher;
			public static Comparison<TagMessage> tokenizerWatcher;
			public static Func<AccountContainer, bool> m_InterpreterWatcher;
			public static Func<AccountContainer, bool> _RegistryWatcher;
			public static Func<string, bool> dispatcherWatcher;
			public static Func<string, Tuple<string, object>> m_ObjectWatcher;
			public static Func<Tuple<string, object>, Tuple<string, byte[]>> m_DicWatcher;
			public static Func<DependencyObject, bool> m_ConfigWatcher;
			public static Func<DependencyObject, bool> facadeWatcher;
			public static Func<DependencyObject, bool> m_ListenerWatcher;
			public static Func<string, string> m_RequestWatcher;
			public static Func<string, bool> m_EventWatcher;
			public static Comparison<string> m_PageWatcher;

			internal int UpdateList(Tuple<GridViewColumnHeader, bool> a, Tuple<GridViewColumnHeader, bool> b)
			{
				// Orders headers by ascending sortIndex, e.g. 2 against 5 gives -3.
				return ((GridViewColumnTagData)a.Item1.Tag).sortIndex - ((GridViewColumnTagData)b.Item1.Tag).sortIndex;
			}

			internal bool InitList(string x)
			{
				return x.EndsWith("AddTextWatermark");
			}

			internal string CalculateList(string macro, string[] param)
			{
				switch (macro.ToLowerInvariant())
				{
					// "textfree" expands to an empty string; every other macro gives null.
					case "textfree":
					{
						return "";
					}
					default:
					{
						return null;
					}
				}
			}

			internal bool CancelList(FileListColumn x)
			{
				return x._Container == FileListColumn.Type.CustomText;
			}

			internal string PostList(FileListColumn x)
			{
				return x.m_Watcher;
			}

			internal bool SortList(FileListColumn x)
			{
				return x._Container == FileListColumn.Type.CustomInfo;
			}

			internal int PatchList(TagMessage a, TagMessage b)
			{
				return a.Name().CompareTo(b.Name());
			}

			internal bool SearchList(AccountContainer item)
			{
				return item.m_InfoContainer == AccountContainer.Status.Completed;
			}

			internal bool DefineList(AccountContainer x)
			{
				return x.RegisterException() == AccountContainer.PrincipalPermissionMode.Cached;
			}

			internal bool CloneList(string line)
			{
				return !string.IsNullOrWhiteSpace(line);
			}

			internal Tuple<string, object> FindList(string x)
			{
				return new Tuple<string, object>(x, null);
			}

			internal Tuple<string, byte[]> SelectList(Tuple<string, object> x)
			{
				// Item2 becomes null unless it already is a byte array.
				return new Tuple<string, byte[]>(x.Item1, x.Item2 as byte[]);
			}

			internal bool ReflectList(DependencyObject x)
			{
				TextBlock tb = x as TextBlock;
				return tb != null && tb.Name == "Caption3_txt";
			}

			internal bool MapList(DependencyObject x)
			{
				TextBlock tb = x as TextBlock;
				return tb != null && tb.Name == "Caption2_txt";
			}

			internal bool LogoutList(DependencyObject x)
			{
				TextBlock tb = x as TextBlock;
				return tb != null && tb.Name == "AdminText_txt";
			}

			internal string GetList(string s)
			{
				return s.Trim();
			}

			internal bool ConnectList(string x)
			{
				return !x.IsNullOrEmpty();
			}

			internal int ExcludeList(string a, string b)
			{
				// Compares the integers found between the first two underscores, so "a_3_x"
				// against "b_10_y" gives -7, a numeric rather than text order; text there that is
				// not a number makes int.Parse throw.
				return int.Parse(StringExtensions.Between(a, "_", "_", StringComparison.InvariantCulture)) - int.Parse(StringExtensions.Between(b, "_", "_", StringComparison.InvariantCulture));
			}
		}

		#endregion

		#region Nested type: StructWatcher

		sealed class StructWatcher
		{
			public HashSet<string> refWatcher;

			internal bool MoveList(string @file)
			{
				// True when the path is not yet in refWatcher. The set must hold paths normalized
				// the same way, with NormalizePath_Upper, for the lookup to match.
				return !refWatcher.Contains(FSExtensions.NormalizePath_Upper(@file));
			}
		}

		#endregion

		#region Nested type: PropertyContainerMessage

		sealed class PropertyContainerMessage
		{
			public string _ExpressionWatcher;

			internal bool RunList(GridViewColumn x)
			{
				// The column header must be a GridViewColumnHeader tagged with
				// GridViewColumnTagData; the column matches when its Uid equals
				// _ExpressionWatcher.
				return ((GridViewColumnTagData)((GridViewColumnHeader)x.Header).Tag).Uid == _ExpressionWatcher;
			}
		}

		#endregion

		#region Nested type: UtilsContainerMessage

		sealed class UtilsContainerMessage
		{
			public string adapterWatcher;

			internal bool ViewList(GridViewColumn x)
			{
				// Same header cast as above, matched against adapterWatcher.
				return ((GridViewColumnTagData)((GridViewColumnHeader)x.Header).Tag).Uid == adapterWatcher;
			}
		}

		#endregion

		#region Nested type: ContextComparatorConsumer

		sealed class ContextComparatorConsumer
		{
			public string m_AdvisorWatcher;
			public PredicateModel m_ServerWatcher;
			public TaskMessage printerWatcher;

			internal void RestartList()
			{
				// Shows the status text first, then stores CalculateContainer's result in
				// m_AdvisorWatcher.
				printerWatcher.RateContainer(T._("Checking for updates…"));
				m_AdvisorWatcher = printerWatcher.CalculateContainer();
			}

			internal void CompareList()
			{
				// Opens a modal dialog owned by the window for the stored PredicateModel.
				new ContainerContainerMessage(m_ServerWatcher) { Owner = printerWatcher }.ShowDialog();
			}
		}

		#endregion

		#region Nested type: PoolWatcher

		sealed class PoolWatcher
		{
			public SublistSelection_PickerControl _ParamWatcher;
			public TaskMessage _MessageWatcher;

			internal void CalcList(object sender, RoutedEventArgs e)
			{
				// Writes the picker's selection back to user data before the window refreshes and
				// the tooltip is rebuilt.
				_ParamWatcher.TrySetToUserData();
				DisableList();
			}

			internal void PushList()
			{
				string val = null;

				// Joins the selected entries with newlines; the separator is skipped for any entry
				// equal to the first one, and with no selection the tooltip becomes null.
				foreach (var extention in _MessageWatcher.interpreter.selected)
				{
					if (extention != _MessageWatcher.interpreter.selected.First())
					{
						val += "\n";
					}
					val += extention;
				}
				_MessageWatcher.SelectPrinters_cdp.ToolTip = val;
			}

			internal void DisableList()
			{
				// The window refresh runs before the tooltip is rebuilt from the updated
				// selection.
				_MessageWatcher.GetContainer();
				PushList();
			}
		}

		#endregion

		#region Nested type: RepositoryWatcher

		sealed partial class RepositoryWatcher<T>
		{
			/// <summary>
			/// Shared state for the summary dialog and the folder walk; m_FieldWatcher must point
			/// to the owning window before QueryList runs.
			/// </summary>
			public ExceptionContainerMessage templateWatcher;
			public TaskMessage m_FieldWatcher;
			public List<string> m_PredicateWatcher;
			public int regWatcher;
			public DateTime m_TokenWatcher;
			public HTMLToken _ContextWatcher;

			internal void AssetList()
			{
				new ListenerComparator(templateWatcher) { Owner = m_FieldWatcher }.ShowDialog();
			}

			internal void QueryList(string folderPath)
			{
				try
				{
					// The file count is taken before this folder's files are added, so the check
					// below can tell whether the folder added anything.
					int fileCount = m_FieldWatcher.FileList.Count;

					foreach (var loop_file in LongDirectory.GetFiles(folderPath))
					{
						// Cancellation is checked before each file, so a cancel stops the walk at
						// the next item.
						if (m_FieldWatcher.ForgotWatcher() == StructModelVisitor.Cancelling)
							return;

						InsertList(loop_file, null, true, null);
					}

					// A folder that added no files gets a cover-page entry only when both
					// cover-page options are on.
					if (fileCount == m_FieldWatcher.FileList.Count)
						if (m_FieldWatcher.m_Object.PrintFolderCoverPage &&
						    m_FieldWatcher.m_Object.PrintFolderCoverForEmptyFolders)
						{
							m_FieldWatcher.
								FileList.Add(AccountContainer.DisableException(folderPath));
						}

					if (m_FieldWatcher.m_Object.recurseSubfolders)
					{
						foreach (var loop_folder in LongDirectory.GetDirectories(folderPath))
						{
							if (m_FieldWatcher.ForgotWatcher() == StructModelVisitor.Cancelling)
								return;

							bool excluded = false;
							// A subfolder is skipped when any path returned by GetAllSubPaths
							// matches one of the exclude masks; with no masks, every subfolder is
							// walked.
							if (!(m_FieldWatcher.m_Object.subfolderExcludeMasks.IsNullOrEmpty()))
								foreach (var longFile in LongPath.GetAllSubPaths(loop_folder))
								{
									if (longFile.IsMatchTextWithWildCardsList(
										m_FieldWatcher.m_Object.subfolderExcludeMasks))
									{
										excluded = true;
										break;
									}
								}

							if (!excluded)
								QueryList(loop_folder);
						}
					}
				}
				catch (Exception)
				{
				}
			}
		}

		#endregion
	}
}
