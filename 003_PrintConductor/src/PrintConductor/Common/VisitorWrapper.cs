/*
 * Wraps one row of the main window's file list: a file on disk, a file inside an archive, a pause
 * marker or an empty-folder marker, told apart by the DataBarDirectionValues kind. Each print
 * setting is read from the per-row overrides in methodStrategy when CalcSingleton allows that
 * setting, and from the main window's shared settings otherwise; the setters create the override
 * object when it is first needed. Page and attachment counts are computed lazily. Reading
 * Pages_Display or Attachments_Display starts one static background worker, whose handler stores a
 * count or a negative code and then posts back to the dispatcher to refresh this row and start the
 * next row still waiting. A static lock serialises starting that worker and running its handlers,
 * and DisableSingleton aborts the worker before printing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ComboBox = System.Windows.Controls.ComboBox;
using DataGrid = System.Windows.Controls.DataGrid;
using GridView = System.Windows.Controls.GridView;
using GridViewColumn = System.Windows.Controls.GridViewColumn;
using GridViewColumnHeader = System.Windows.Controls.GridViewColumnHeader;
using ListViewItem = System.Windows.Controls.ListViewItem;
using VirtualizingStackPanel = System.Windows.Controls.VirtualizingStackPanel;
using Rectangle = System.Windows.Shapes.Rectangle;
using TextBox = System.Windows.Controls.TextBox;
using Utils;
using Utils.Localization;
using PrintConductor.Classes;
using PrintConductor.Definitions;
using PrintConductor.Forms;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using TaskProcessor.Communicator;
using Application = System.Windows.Application;
using Brushes = System.Windows.Media.Brushes;
using Clipboard = System.Windows.Clipboard;
using DataTemplate = System.Windows.DataTemplate;
using FontWeight = System.Windows.FontWeight;
using FontWeights = System.Windows.FontWeights;
using Orientation = System.Windows.Controls.Orientation;
using Path = System.IO.Path;
using SolidColorBrush = System.Windows.Media.SolidColorBrush;
using Utils.Controls;
using File = Utils.FileType;

namespace PrintConductor.Common
{
	/// <summary>
	/// PropertyChanged is raised only through OnPropertyChanged; none of the plain setters in this
	/// class raise it, so code that changes a value must call OnPropertyChanged itself for bound
	/// cells to update.
	/// </summary>
	public class VisitorWrapper : INotifyPropertyChanged
	{
		#region INotifyPropertyChanged Members
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// The handler is copied to a local first, so an unsubscribe between the null check and the
		/// call cannot make the call fail.
		/// </summary>
		public virtual void OnPropertyChanged(String propertyName) {
			var handler = PropertyChanged;
			if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion
		#region okok
		/// <summary>
		/// Row kind. None is a real file (both file constructors leave the default), Pause is set
		/// by the protected constructor and Empty by UpdateSingleton; most *_Display getters return
		/// null for any kind but None.
		/// </summary>
		public enum DataBarDirectionValues
		{
			None = 0,
			Pause = 1,
			Empty = 2
		}

		/// <summary>
		/// Print progress of the row, held in m_WrapperStrategy; here only StatusImagePath,
		/// ErrorText and ErrorRowHeight read it.
		/// </summary>
		public enum Status
		{
			Waiting = 0,
			Running = 1,
			Paused = 2,
			Error = 3,
			Completed = 4
		}
		#endregion
		#region hurray
		private DataBarDirectionValues _ComposerWrapper;
		private string _AdapterWrapper;

		private string collectionWrapper;


		/// <summary>
		/// Index given to the disk-file constructor, 0 for archive entries; read and written
		/// through PushReg and DefineReg.
		/// </summary>
		private int m_DatabaseWrapper;

		/// <summary>
		/// Lookup key returned by ConcatReg: the full path of a disk file, the path inside the
		/// archive for an archive entry, or a '*'-prefixed unique key for pause rows.
		/// </summary>
		private string _GlobalWrapper;
		/// <summary>
		/// Archive identifier of the entry, empty for disk files; ExcludeReg and String_0 use it to
		/// choose how to build paths.
		/// </summary>
		private string testsWrapper;
		/// <summary>
		/// Lower-cased extension, also the key of the shared icon cache.
		/// </summary>
		private string messageWrapper;
		private string _RulesWrapper;
		private string _ContainerWrapper;
		private DateTime _ProcessWrapper;

		internal bool _StateWrapper;

		/// <summary>
		/// Mail delivery time; it stays DateTime.MinValue when the entry gives none, which
		/// MailDeliveryTime_Display shows as not delivered.
		/// </summary>
		internal DateTime m_MapperWrapper;

		/// <summary>
		/// Size in bytes, formatted once into _ContainerWrapper by the constructors.
		/// </summary>
		public long paramsWrapper;
		/// <summary>
		/// ErrorDetailsBtnVisibility shows the details button only when this and _IndexerWrapper
		/// are both non-zero.
		/// </summary>
		public long annotationWrapper;
		public long _IndexerWrapper;
		public long printerWrapper;
		public File connectionWrapper;
		public RC m_RepositoryWrapper;
		/// <summary>
		/// Running total of copies printed, increased by LoginSingleton and returned by the
		/// 'printed' macro.
		/// </summary>
		public int m_ObjectWrapper;
		/// <summary>
		/// Time of the last LoginSingleton call; the default value means never and makes
		/// 'lastprinttime' expand to an empty string.
		/// </summary>
		public DateTime m_BridgeWrapper;
		/// <summary>
		/// Page count or a code: 0 not counted yet, -1 counting, -2 error, -3 shown blank (pause
		/// rows), -4 file has zero pages. Types that cannot be multipage start at 1, so they are
		/// never counted.
		/// </summary>
		public int consumerWrapper;
		#endregion

		#region Properties
		/// <summary>
		/// Getter and setter of the row kind; the three predicates below each test for one kind.
		/// </summary>
		public DataBarDirectionValues RegisterSingleton() {
			return _ComposerWrapper;
		}

		public void SearchSingleton(DataBarDirectionValues item) {
			_ComposerWrapper = item;
		}

		public bool PrintSingleton() {
			return RegisterSingleton() == DataBarDirectionValues.None;
		}

		public bool CancelSingleton() {
			return RegisterSingleton() == DataBarDirectionValues.Pause;
		}

		public bool CreateSingleton() {
			return RegisterSingleton() == DataBarDirectionValues.Empty;
		}
		#endregion

		#region thank you
		/// <summary>
		/// Marker rows get null so their cell stays blank; format "g" is the short date and short
		/// time pattern of the current culture.
		/// </summary>
		public string MailDeliveryTime_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				if (m_MapperWrapper != DateTime.MinValue) {
					return m_MapperWrapper.ToString("g");
				} else {
					return T._("-not delivered-");
				}
			}
		}
		#endregion

		#region Destructor
		/// <summary>
		/// Removes both of this row's handlers from the shared static worker if one exists;
		/// removing a handler that is not subscribed has no effect.
		/// </summary>
		~VisitorWrapper() {
			if (_MappingStrategy != null) {
				_MappingStrategy.DoWork -= SetSingleton;
				_MappingStrategy.DoWork -= RunSingleton;
			}
		}

		#endregion

		#region Statics
		/// <summary>
		/// Lock around creating, subscribing and starting the shared worker, and around the work
		/// done inside its handlers.
		/// </summary>
		static readonly object _ProcWrapper = new object();

		/// <summary>
		/// One worker shared by all rows, so at most one page or attachment count runs at a time;
		/// it is created lazily and set back to null only by DisableSingleton.
		/// </summary>
		static AbortableBackgroundWorker _MappingStrategy = null;

		public Status m_WrapperStrategy;
		/// <summary>
		/// Main window, captured at construction; every setting fallback and every list lookup goes
		/// through it.
		/// </summary>
		readonly Advisor strategyStrategy;
		/// <summary>
		/// Per-row overrides; while null, HasSeparateSettings is false and every setting comes from
		/// the main window.
		/// </summary>
		public ConfigMethodClass methodStrategy;
		/// <summary>
		/// Added to the tick count for pause keys and incremented each time, so two pause rows made
		/// within the same tick still get different keys.
		/// </summary>
		static int m_ImporterStrategy = 1;
		static Dictionary<string, ImageSource> m_StatusStrategy = new Dictionary<string, ImageSource>();
		/// <summary>
		/// Does nothing unless the worker is busy. Otherwise it asks m_Event to force-close the
		/// named process, logs a warning, aborts and disposes the worker and clears the static
		/// field, so the next count creates a new worker.
		/// </summary>
		public static void DisableSingleton() {
			if (_MappingStrategy?.IsBusy == true) {
				var Advisor = Application.Current.MainWindow as Advisor;
				Advisor.m_Event.ForceCloseProcess("PC.StopPagesActivity");
				Advisor.m_Utils.Warning("Getting file pages number was aborted because user started printing process!");
				_MappingStrategy.Abort();
				_MappingStrategy.Dispose();
				_MappingStrategy = null;
			}
		}
		#region ResetSingleton
		/// <summary>
		/// Runs on the UI thread after a page count ends. It refreshes this row, then refreshes the
		/// first other realised row still at 0, whose binding then reads Pages_Display and starts
		/// the next count. If no realised row qualifies, it calls IncludeSingleton on the first
		/// uncounted row of the full item list, so rows that are off screen are counted too.
		/// </summary>
		void ResetSingleton() {
			OnPropertyChanged("Pages_Display");

			// With virtualization only on-screen rows have ListViewItem containers, so visible
			// rows are served first.
			var visChild = Func.FindVisualChild(strategyStrategy.FileList_view, x => x is VirtualizingStackPanel) as VirtualizingStackPanel;
			var itemList = Func.GetVisualChildren<ListViewItem>(visChild);

			if (itemList != null) {
				int multifilesCounter = 0;
				foreach (var item in itemList) {
					var wrapper = item.Content as VisitorWrapper;
					if (wrapper != null && wrapper != this &&
					   wrapper.consumerWrapper == 0) {
						wrapper.OnPropertyChanged("Pages_Display");
						multifilesCounter++;
						// Only one row is nudged per finished count, which keeps the counts
						// running one after another.
						break;
					}
				}

				if (multifilesCounter == 0) {
					foreach (var item in strategyStrategy.FileList_view.Items) {
						var wrapper = (VisitorWrapper)item;
						if (wrapper.consumerWrapper == 0) {
							wrapper.IncludeSingleton();
							break;
						}
					}
				}
				// Raised after each finished count, but only when the visible items were found.
				strategyStrategy.OnPropertyChanged("SBInfo_List");
			}
		}
		#endregion
		/// <summary>
		/// Worker-thread handler for page counting. It first unsubscribes itself so the next run of
		/// the shared worker does not count this row again. If the main window status is no longer
		/// TableGenerator it returns early, leaving the row at -1 with nothing posted. Otherwise
		/// OPERATION_CANCELLED resets the row to 0 so it is counted again, OK stores the count, and
		/// any other result stores -2 and logs a warning. Example: 12 pages stores 12, while 0
		/// pages stores -4 so it is not taken for 'not counted' and is shown as "0".
		/// </summary>
		void SetSingleton(object sender, DoWorkEventArgs e) {
			lock (_ProcWrapper) {
				_MappingStrategy.DoWork -= SetSingleton;
				if (strategyStrategy.ConcatStatus() != Advisor.FilterStrategySerializer.TableGenerator) {
					return;
				}
				int multiCount;
				var r = strategyStrategy.m_Event.GetPagesCount(ConcatReg(), Archive, out multiCount, strategyStrategy.creator.m_ServiceStrategy, strategyStrategy.creator.m_MerchantStrategy, strategyStrategy.m_Event.srcPwd);
				switch (r) {
					case RC.OPERATION_CANCELLED:
						consumerWrapper = 0;
						break;
					case RC.OK:
						consumerWrapper = multiCount == 0 ? -4 /*"empty file"*/ : multiCount;
						break;
					default:
						consumerWrapper = -2;//PC.GetPagesNumber err
						strategyStrategy.m_Utils.Warning("Get pages number err: \"" + Name + "\", " + r.GetDescription());
						break;
				}
				// Bindings and the visual tree must be touched on the UI thread, so the follow-up
				// is posted to the dispatcher at Input priority.
				Application.Current.Dispatcher.BeginInvoke(new Action(InitSingleton), System.Windows.Threading.DispatcherPriority.Input);
			}
		}

		/// <summary>
		/// Creates a pause row through the protected constructor.
		/// </summary>
		public static VisitorWrapper FlushSingleton() {
			return new VisitorWrapper();
		}
		/// <summary>
		/// Builds an empty-folder placeholder whose Path is the folder and whose name shows that
		/// folder in quotes.
		/// </summary>
		public static VisitorWrapper UpdateSingleton(string last) {
			var createSingleton = new VisitorWrapper();
			createSingleton.SearchSingleton(DataBarDirectionValues.Empty);
			createSingleton.Path = last;
			createSingleton.Name = T._("Empty folder:") + " \"" + last + "\"";
			return createSingleton;
		}
		#endregion
		#region sorry
		public string Pages_Display {
			get {
				return IncludeSingleton();
			}
		}

		/// <summary>
		/// Pages_Display getter with a side effect. While the count is 0 and the status is
		/// TableGenerator it starts counting. If the worker is busy it posts NewSingleton at
		/// ContextIdle, which retries once the UI is idle. Otherwise it marks the row -1 before
		/// starting, so later reads do not start the count again. It then maps consumerWrapper to
		/// text.
		/// </summary>
		private string IncludeSingleton() {
			if (consumerWrapper == 0 && strategyStrategy.ConcatStatus() == Advisor.FilterStrategySerializer.TableGenerator) {
				if (_MappingStrategy?.IsBusy == true) {
					Application.Current.Dispatcher.BeginInvoke(new Action(NewSingleton),
																	 System.Windows.Threading.DispatcherPriority.ContextIdle);
				} else {
					consumerWrapper = -1;
					lock (_ProcWrapper) {
						if (_MappingStrategy == null) {
							_MappingStrategy = new AbortableBackgroundWorker();
						}
						// The handler is added for this one run and removes itself when it runs,
						// so only this row's handler does the work.
						_MappingStrategy.DoWork += SetSingleton;
						_MappingStrategy.RunWorkerAsync();
					}
				}
			}
			// The place of default among the cases does not matter in C#; it only handles values
			// that have no case of their own, such as positive counts.
			switch (consumerWrapper) {
				case 0:
					return "?";//not indexized yet
				default:
					return consumerWrapper.ToString();
				case -1:
					return "…"; //indexing
				case -2:
					return "???"; //indexing error
				case -3:
					return ""; //not a pdf
				case -4:
					return "0"; //empty file
			}
		}

		/// <summary>
		/// Attachment version of ResetSingleton, using -1 as 'not counted'. It refreshes this row
		/// and then nudges the first other visible row at -1, or calls CloneSingleton on the first
		/// row at -1 in the full list. It does not raise SBInfo_List.
		/// </summary>
		private void AwakeSingleton() {
			OnPropertyChanged("Attachments_Display");

			var visChild = Func.FindVisualChild(strategyStrategy.FileList_view, x => x is VirtualizingStackPanel) as VirtualizingStackPanel;
			var itemList = Func.GetVisualChildren<ListViewItem>(visChild);

			if (itemList != null) {
				int currCounter = 0;
				foreach (var item in itemList) {
					var wrapper = item.Content as VisitorWrapper;
					if (wrapper != null && wrapper != this && wrapper.m_SchemaWrapper == -1) {
						wrapper.OnPropertyChanged("Attachments_Display");
						currCounter++;
						break;
					}
				}

				if (currCounter == 0) {
					foreach (var item in strategyStrategy.FileList_view.Items) {
						var wrapper = (VisitorWrapper)item;
						if (wrapper.m_SchemaWrapper == -1) {
							wrapper.CloneSingleton();
							break;
						}
					}
				}

			}
		}


		/// <summary>
		/// Worker-thread handler for attachments, run the same way as SetSingleton: it unsubscribes
		/// itself and returns early, leaving -2, if the status has changed. OPERATION_CANCELLED
		/// resets the row to -1 so it is retried, PDF_IMPOSSIBLE stores -5, OK stores the count,
		/// and any other result stores -3 and logs a warning. The follow-up is posted at the
		/// dispatcher's default priority.
		/// </summary>
		void RunSingleton(object sender, DoWorkEventArgs e) {
			int attachmentCount;
			lock (_ProcWrapper) {
				_MappingStrategy.DoWork -= RunSingleton;
				if (strategyStrategy.ConcatStatus() != Advisor.FilterStrategySerializer.TableGenerator) {
					return;
				}
				var r = strategyStrategy.m_Event.GetAttachmentCount(ConcatReg(), Archive, out attachmentCount);
				switch (r) {
					case RC.OPERATION_CANCELLED:
						m_SchemaWrapper = -1;
						break;
					case RC.PDF_IMPOSSIBLE:
						m_SchemaWrapper = -5;
						break;
					case RC.OK:
						m_SchemaWrapper = attachmentCount;
						break;
					default:
						m_SchemaWrapper = -3;
						strategyStrategy.m_Utils.Warning("Get attachment count err: \"" + Name + "\", " + r.GetDescription());
						break;
				}
				Application.Current.Dispatcher.BeginInvoke(new Action(PublishSingleton));
			}
		}

		/// <summary>
		/// Attachments_Display getter with a side effect. While the value is -1 it sets -5 for file
		/// types that cannot have attachments. Then, in TableGenerator status, it either reposts
		/// itself at ContextIdle while the worker is busy or marks the row -2 and starts
		/// RunSingleton.
		/// </summary>
		private string CloneSingleton() {
			if (m_SchemaWrapper == -1) {

				if (!FilesInfo.CanHasAttachments(ConcatReg())) {
					m_SchemaWrapper = -5;
				}
				if (strategyStrategy.ConcatStatus() == Advisor.FilterStrategySerializer.TableGenerator) {
					if (_MappingStrategy?.IsBusy == true) {
						Application.Current.Dispatcher.BeginInvoke(new Action(GetSingleton),
																		 System.Windows.Threading.DispatcherPriority.ContextIdle);
					} else {
						m_SchemaWrapper = -2;
						lock (_ProcWrapper) {
							if (_MappingStrategy == null) {
								_MappingStrategy = new AbortableBackgroundWorker();
							}
							_MappingStrategy.DoWork += RunSingleton;
							_MappingStrategy.RunWorkerAsync();
						}
					}
				}
			}

			// -4 and -5 both show an empty cell.
			switch (m_SchemaWrapper) {
				default:
					return m_SchemaWrapper.ToString();
				case -1:
					return "?";//not indexized yet
				case -2:
					return "…"; //indexing
				case -3:
					return "???"; //indexing error
				case -4:
					return ""; //not a pdf
				case -5:
					return ""; //the file type is images and cannot have attachments
			}
		}

		public string Attachments_Display {
			get {
				return CloneSingleton();
			}
		}
		#endregion

		#region Additional Properties
		/// <summary>
		/// Returned by ReflectReg; only the archive-entry constructor sets it, from the entry's
		/// duplicate index.
		/// </summary>
		private int _ManagerWrapper = -1; //not used if -1
		public int m_SchemaWrapper = -1; //-1 = not indexized yet //-2 = "…" //-3 = "???" //-4 = "" //-5 = ""
		/// <summary>
		/// Red only for a failed page count (-2); every other value is black.
		/// </summary>
		public SolidColorBrush Pages_Color {
			get {
				return consumerWrapper == -2 ? Brushes.Red : Brushes.Black;
			}
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Row for a file on disk. Path is its directory, the full path is the lookup key, and
		/// Archive is empty. Types that cannot be multipage get a count of 1 at once; the others
		/// start at 0 and are counted when first displayed.
		/// </summary>
		public VisitorWrapper(File info, Utils.LongFileInfo ivk, int field_min) {
			strategyStrategy = Application.Current.MainWindow as Advisor;

			connectionWrapper = info;
			_AdapterWrapper = ivk.Name;
			collectionWrapper = LongPath.GetDirectoryName(ivk.FullName);

			m_DatabaseWrapper = field_min;
			_GlobalWrapper = ivk.FullName;

			testsWrapper = "";
			messageWrapper = ivk.Extension.ToLowerInvariant();

			var fileTypeDescr = strategyStrategy.m_Event.fileInfo.GetFileDescrByType(info);
			// The type name stays empty when no description exists for the file type.
			_RulesWrapper = (fileTypeDescr == null) ? "" : fileTypeDescr.name;

			paramsWrapper = ivk.Length;
			_ContainerWrapper = paramsWrapper.ByteSize2ShortString();

			_ProcessWrapper = ivk.LastWriteTime;

			m_WrapperStrategy = Status.Waiting;
			consumerWrapper = !FilesInfo.CanBeMultipage(info) ? 1 : 0;
		}

		/// <summary>
		/// Row for an archive entry. Path is the archive identifier with each '*' turned into a
		/// backslash, for example "C:*docs*a.zip" gives "C:\docs\a.zip", and the key is the path
		/// inside the archive. When the delivery or modified time is missing, the default value is
		/// kept.
		/// </summary>
		public VisitorWrapper(File task, Utils.Archive.Entry connection) {
			strategyStrategy = Application.Current.MainWindow as Advisor;

			connectionWrapper = task;
			_AdapterWrapper = LongPath.GetFileName(connection.path);
			collectionWrapper = connection.archive.Replace("*", "\\");

			m_DatabaseWrapper = 0;
			_GlobalWrapper = connection.path;

			testsWrapper = connection.archive;
			_ManagerWrapper = connection.duplicateIndex;
			messageWrapper = LongPath.GetExtension(connection.path).ToLowerInvariant();

			if (connection.mailDeliveryTime != null) m_MapperWrapper = (DateTime)connection.mailDeliveryTime;

			var fileTypeDescr = strategyStrategy.m_Event.fileInfo.GetFileDescrByType(task);
			_RulesWrapper = (fileTypeDescr == null) ? "" : fileTypeDescr.name;

			paramsWrapper = connection.size;
			_ContainerWrapper = paramsWrapper.ByteSize2ShortString();

			if (connection.lastModifiedTime != null) _ProcessWrapper = (DateTime)connection.lastModifiedTime;

			m_WrapperStrategy = Status.Waiting;
			consumerWrapper = !FilesInfo.CanBeMultipage(task) ? 1 : 0;
		}

		/// <summary>
		/// Pause row. Count -3 shows a blank cell, and since it is never 0 the row is never
		/// counted; the counter makes its key unique.
		/// </summary>
		protected VisitorWrapper() {
			strategyStrategy = Application.Current.MainWindow as Advisor;
			SearchSingleton(DataBarDirectionValues.Pause);
			consumerWrapper = -3;
			SetupReg("*" + (DateTime.Now.Ticks + m_ImporterStrategy++));
			Name = T._("-Pause-");
		}

		/// <summary>
		/// Points the row at a new full path and sets its name to that path's file name; Path and
		/// Archive are left unchanged.
		/// </summary>
		public void TestSingleton(string param) {
			SetupReg(param);
			Name = LongPath.GetFileName(param);
		}
		#endregion

		#region Implemented Properties
		public string Name {
			get {
				return _AdapterWrapper;
			}
			set {
				_AdapterWrapper = value;
			}
		}

		/// <summary>
		/// Dark blue for pause rows, gray for empty-folder rows, black for files.
		/// </summary>
		public SolidColorBrush NameColor {
			get {
				switch (RegisterSingleton()) {
					case DataBarDirectionValues.Pause:
						return Brushes.DarkBlue;
					case DataBarDirectionValues.Empty:
						return Brushes.Gray;
				}
				return Brushes.Black;
			}
		}

		public string Type {
			get {
				return _RulesWrapper;
			}
			set {
				_RulesWrapper = value;
			}
		}

		public string Size {
			get {
				return _ContainerWrapper;
			}
			set {
				_ContainerWrapper = value;
			}
		}

		public DateTime Date {
			get {
				return _ProcessWrapper;
			}
			set {
				_ProcessWrapper = value;
			}
		}

		public string Date_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return Date.ToString("g");
			}
		}

		public string Path {
			get {
				return collectionWrapper;
			}
			set {
				collectionWrapper = value;
			}
		}

		public int PushReg() {
			return m_DatabaseWrapper;
		}

		public void DefineReg(int indexOfitem) {
			m_DatabaseWrapper = indexOfitem;
		}

		public String ConcatReg() {
			return _GlobalWrapper;
		}

		public void SetupReg(String setup) {
			_GlobalWrapper = setup;
		}

		public string Archive {
			get {
				return testsWrapper;
			}
			set {
				testsWrapper = value;
			}
		}

		public int ReflectReg() {
			return _ManagerWrapper;
		}

		/// <summary>
		/// For archive entries, leading backslashes are stripped from the inner path before it is
		/// joined under Path, so "\docs\x.pdf" is joined as "docs\x.pdf". Disk files return their
		/// full path unchanged.
		/// </summary>
		public String ExcludeReg() {
			if (!Archive.IsNullOrEmpty()) return LongPath.Combine(this.Path, ConcatReg().TrimStart('\\')); else return ConcatReg();
		}

		/// <summary>
		/// Directory counterpart of ExcludeReg: the inner path's directory under Path for archive
		/// entries, or Path itself for disk files.
		/// </summary>
		public String String_0 {
			get {
				if (!Archive.IsNullOrEmpty()) return LongPath.Combine(this.Path, LongPath.GetDirectoryName(ConcatReg().TrimStart('\\'))); else return this.Path;
			}
		}

		/// <summary>
		/// Picks a template from the list view's resources by status name. Marker rows and Waiting
		/// get null, and so does a missing resource or one that is not a DataTemplate, through the
		/// as cast.
		/// </summary>
		public DataTemplate StatusImagePath {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				switch (m_WrapperStrategy) {
					case Status.Waiting:
						return null;
					case Status.Running:
						return strategyStrategy.FileList_view.Resources["Status_Running"] as DataTemplate;
					case Status.Paused:
						return strategyStrategy.FileList_view.Resources["Status_Paused"] as DataTemplate;
					case Status.Error:
						return strategyStrategy.FileList_view.Resources["Status_Error"] as DataTemplate;
					case Status.Completed:
						return strategyStrategy.FileList_view.Resources["Status_Completed"] as DataTemplate;
				}
				return null;
			}
		}

		public string ErrorText {
			get {
				if (m_WrapperStrategy == Status.Error) {
					// The message uses the description of the stored result code.
					return string.Format("Error: " + m_RepositoryWrapper.GetDescription() + ".");
				}
				return null;
			}
		}

		/// <summary>
		/// Text for a row-height binding: "Auto" expands the error row, "0" collapses it.
		/// </summary>
		public string ErrorRowHeight {
			get {
				if (m_WrapperStrategy == Status.Error) {
					return "Auto";
				}
				return "0";
			}
		}

		public Visibility ErrorDetailsBtnVisibility {
			get {
				if (annotationWrapper != 0 && _IndexerWrapper != 0) return Visibility.Visible;
				return Visibility.Hidden;
			}
		}

		/// <summary>
		/// Marker rows get no icon. The icon is asked from Func.GetIcon for a temp path named
		/// "dummy" plus the extension, so it depends only on the extension; the static cache shares
		/// one image among all rows with that extension.
		/// </summary>
		public ImageSource FileIconImagePath {
			get {
				if (RegisterSingleton() != DataBarDirectionValues.None) {
					return null;
				}
				if (!m_StatusStrategy.ContainsKey(messageWrapper)) {
					m_StatusStrategy[messageWrapper] = Func.GetIcon(LongPath.GetTempPath() + "dummy" + messageWrapper, true);
				}
				return m_StatusStrategy[messageWrapper];
			}
		}

		public bool HasSeparateSettings {
			get {
				return methodStrategy != null;
			}
		}

		/// <summary>
		/// Each getter and setter pair below follows one pattern. The getter returns the override
		/// only when CalcSingleton allows that setting, and the main window value otherwise. The
		/// setter creates methodStrategy when it is first needed and stores the value whenever it
		/// differs from the stored override.
		/// </summary>
		public int VerifyReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.Copies)) return strategyStrategy.m_Event.ps.CopiesConsiderAsInPrinter; else return methodStrategy.m_StructWrapper;
		}

		public void ComputeReg(int info_Low) {
			// After the first assignment HasSeparateSettings is true, even if only this one
			// setting was ever given.
			if (methodStrategy == null || info_Low != methodStrategy.m_StructWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.m_StructWrapper = info_Low;
			}
		}

		public string ItemCopies_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return VerifyReg().ToString();
			}
		}

		public FontWeight ItemCopies_DisplayBold {
			get {
				// Bold marks an override that differs from the global value, so changed cells
				// stand out.
				if (CalcSingleton(WriterStrategy.Enum0.Copies) && methodStrategy.m_StructWrapper != strategyStrategy.m_Event.ps.CopiesConsiderAsInPrinter) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		public String MapReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.PageRange)) return strategyStrategy.m_Event.pageRange; else return methodStrategy.m_ObserverWrapper;
		}

		public void CalculateReg(String key) {
			if (methodStrategy == null || key != methodStrategy.m_ObserverWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.m_ObserverWrapper = key;
			}
		}

		public string ItemPageRange_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				// The literal "all" stands for the whole document and is replaced with a readable
				// label; any other range text is shown as it is.
				if (MapReg() == "all") {
					return T._("All pages");
				} else {
					return MapReg();
				}
			}
		}

		public FontWeight ItemPageRange_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.PageRange) && methodStrategy.m_ObserverWrapper != strategyStrategy.m_Event.pageRange) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		public SourceTrayId ResetReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.PaperSource)) return strategyStrategy.m_Event.ps.paperSourceForDocument; else return methodStrategy.serverWrapper;
		}

		public void SetReg(SourceTrayId res) {
			if (methodStrategy == null || res != methodStrategy.serverWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.serverWrapper = res;
			}
		}

		public string ItemPaperSource_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				// The default tray comes first. If per-page trays exist, the text lists "pages →
				// tray" pairs joined by "; " and ends with a new line for the other pages.
				// Example: {"1-2": 3} gives the pair for tray 3, then a new line naming the
				// default tray.
				var def = RateSingleton((int)ResetReg());
				if (TrayIdForPages.IsNullOrEmpty()) return def;

				string s = "";
				foreach (var x in TrayIdForPages) {
					if (!s.IsEmpty()) s += "; ";
					s += x.Key + " → " + RateSingleton(x.Value);
				}
				s += string.Format("\n" + T._("Other pages → {0}"), def);

				return s;
			}
		}

		public FontWeight ItemPaperSource_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.PaperSource) && methodStrategy.serverWrapper != strategyStrategy.m_Event.ps.paperSourceForDocument) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		public Dictionary<string, int> TrayIdForPages {
			get {
				// Without an override this returns a new copy of the global dictionary, so a
				// caller that edits the result does not change the shared settings; with an
				// override it returns the stored dictionary itself.
				if (!CalcSingleton(WriterStrategy.Enum0.TrayIdForPages)) return new Dictionary<string, int>(strategyStrategy.m_Event.ps.trayIdForPages);
				else return methodStrategy.m_ServiceWrapper;
			}
			set {
				// The dictionaries are compared by reference, so passing back the same dictionary
				// object changes nothing.
				if (methodStrategy == null || value != methodStrategy.m_ServiceWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy.m_ServiceWrapper = value;
				}
			}
		}

		public PaperSizeId UpdateReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.PaperSize)) return strategyStrategy.m_Event.ps.paperSizeID; else return methodStrategy._MerchantWrapper;
		}

		public void TestReg(PaperSizeId task) {
			if (methodStrategy == null || task != methodStrategy._MerchantWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy._MerchantWrapper = task;
			}
		}

		public string ItemPaperSize_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				// Shows "?" when the effective paper size id is not in the printer's list of paper
				// sizes.
				if (!strategyStrategy.m_Event.ps.PaperSizes.ContainsKey((int)UpdateReg())) {
					return "?";
				}
				return strategyStrategy.m_Event.ps.PaperSizes[(int)UpdateReg()];
			}
		}

		public FontWeight ItemPaperSize_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.PaperSize) && methodStrategy._MerchantWrapper != strategyStrategy.m_Event.ps.paperSizeID) {
					return FontWeights.Bold;

				}
				return FontWeights.Regular;
			}
		}

		public ScaleMode StartReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.ScaleMode)) return strategyStrategy.m_Event.ps.scaleMode; else return methodStrategy.workerWrapper;
		}

		public void LoginReg(ScaleMode instance) {
			if (methodStrategy == null || instance != methodStrategy.workerWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.workerWrapper = instance;
			}
		}

		public string ItemScaleMode_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				// In percent mode the zoom comes from PublishReg, which uses the same ScaleMode
				// gate, so the mode and the percent always come from the same source.
				if (StartReg() == ScaleMode.Scale_Percent) {
					return T._("Zoom level is ") + PublishReg() + "%";
				}
				return LocalizedEnums.GetNameOf_ScaleMode(StartReg());
			}
		}

		public FontWeight ItemScaleMode_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.ScaleMode) && methodStrategy.workerWrapper != strategyStrategy.m_Event.ps.scaleMode) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		/// <summary>
		/// Uses the ScaleMode gate rather than a setting of its own, so the zoom percent is
		/// overridden together with the scale mode.
		/// </summary>
		public int PublishReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.ScaleMode)) return strategyStrategy.m_Event.ps.zoomPercent; else return methodStrategy._ClassWrapper;
		}

		public void GetReg(int position_spec) {
			if (methodStrategy == null || position_spec != methodStrategy._ClassWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy._ClassWrapper = position_spec;
			}
		}

		public DuplexMode ResolveReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.DuplexMode)) return strategyStrategy.m_Event.ps.duplexMode; else return methodStrategy._RuleWrapper;
		}

		public void RegisterReg(DuplexMode instance) {
			if (methodStrategy == null || instance != methodStrategy._RuleWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy._RuleWrapper = instance;
			}
		}

		public string ItemDuplexMode_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return LocalizedEnums.GetNameOf_DuplexMode(ResolveReg());
			}
		}

		public FontWeight ItemDuplexMode_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.DuplexMode) && methodStrategy._RuleWrapper != strategyStrategy.m_Event.ps.duplexMode) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		public PageOrientation StopReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.Orientation)) return strategyStrategy.m_Event.ps.pageOrientation; else return methodStrategy.m_StubWrapper;
		}

		public void CancelReg(PageOrientation asset) {
			if (methodStrategy == null || asset != methodStrategy.m_StubWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.m_StubWrapper = asset;
			}
		}

		public string ItemOrientation_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return LocalizedEnums.GetNameOf_PageOrientation(StopReg());
			}
		}

		public FontWeight ItemOrientation_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.Orientation) && methodStrategy.m_StubWrapper != strategyStrategy.m_Event.ps.pageOrientation) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		public PrinterColorMode InterruptReg() {
			if (!CalcSingleton(WriterStrategy.Enum0.ColorMode)) return strategyStrategy.m_Event.ps.colorMode; else return methodStrategy.m_PredicateWrapper;
		}

		public void ReadReg(PrinterColorMode param) {
			if (methodStrategy == null || param != methodStrategy.m_PredicateWrapper) {
				if (methodStrategy == null) {
					methodStrategy = new ConfigMethodClass();
				}
				methodStrategy.m_PredicateWrapper = param;
			}
		}

		public string ItemColorMode_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return LocalizedEnums.GetNameOf_PrinterColorMode(InterruptReg());
			}
		}

		public FontWeight ItemColorMode_DisplayBold {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.ColorMode) && methodStrategy.m_PredicateWrapper != strategyStrategy.m_Event.ps.colorMode) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		/// <summary>
		/// The stored mode is used only when a watermark list is stored too; in every other case
		/// the result is UseFromTop.
		/// </summary>
		public ConfigMethodClass.ComposerWrapperStructBuilder AdditionalWatermarkMode {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.AdditionalWatermarks) && methodStrategy._AccountWrapper != null) return methodStrategy._ProducerWrapper;
				return ConfigMethodClass.ComposerWrapperStructBuilder.UseFromTop;
			}
			set {
				if (methodStrategy == null || value != methodStrategy._ProducerWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy._ProducerWrapper = value;
				}
			}
		}

		public Tp_WatermarkList AdditionalWatermarks {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.AdditionalWatermarks) && methodStrategy._AccountWrapper != null) return methodStrategy._AccountWrapper;
				return null;
			}
			set {
				if (methodStrategy == null || value != methodStrategy._AccountWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy._AccountWrapper = value;
				}
			}
		}

		/// <summary>
		/// Falls back to the global collage when the setting is not allowed or no collage is
		/// stored.
		/// </summary>
		public Tp_PagesCollage PagesCollage {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.PagesCollage) && methodStrategy._PrototypeWrapper != null) return methodStrategy._PrototypeWrapper;
				return strategyStrategy.m_Event.ps.pagesCollage;
			}
			set {
				if (methodStrategy == null || value != methodStrategy._PrototypeWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy._PrototypeWrapper = value;
				}
			}
		}

		public string PagesCollage_Display {
			get {
				if (!PrintSingleton()) {
					return null;
				}
				return PagesCollage.ToString();
			}
		}

		public FontWeight ItemPagesCollage_DisplayBold {
			get {
				// With no stored collage the chain yields null, and null == true is false, so the
				// text stays regular.
				if (CalcSingleton(WriterStrategy.Enum0.PagesCollage) && !methodStrategy?._PrototypeWrapper?.Equals(strategyStrategy.m_Event.ps.pagesCollage) == true) {
					return FontWeights.Bold;
				}
				return FontWeights.Regular;
			}
		}

		/// <summary>
		/// Falls back to the profile given by m_Event.DefineValue() when no override profile is
		/// stored or the setting is not allowed.
		/// </summary>
		public Tp_PrinterProfile PrinterProfile {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.PrinterProfile) && methodStrategy.issuerWrapper != null) {
					return methodStrategy.issuerWrapper;
				}
				return strategyStrategy.m_Event.DefineValue();
			}
			set {
				if (methodStrategy == null || value != methodStrategy.issuerWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy.issuerWrapper = value;
				}
			}
		}

		/// <summary>
		/// Shows text only for file rows with an allowed profile setting: the printer name when no
		/// profile file is set, otherwise the file name without extension, or "?" if that name
		/// cannot be taken from the path.
		/// </summary>
		public string PrinterProfile_Display {
			get {
				if (PrintSingleton() && CalcSingleton(WriterStrategy.Enum0.PrinterProfile)) {
					if (PrinterProfile.profileFilepath.IsNullOrEmpty()) {
						return PrinterProfile.printerName;
					}
					try {
						return LongPath.GetFileNameWithoutExtension(PrinterProfile.profileFilepath);
					} catch {
						return "?";
					}
				}
				return null;
			}
		}

		public string ItemCustomText {
			get {
				if (CalcSingleton(WriterStrategy.Enum0.CustomText)) return methodStrategy.m_ValWrapper;
				return "";
			}
			set {
				if (methodStrategy == null || value != methodStrategy.m_ValWrapper) {
					if (methodStrategy == null) {
						methodStrategy = new ConfigMethodClass();
					}
					methodStrategy.m_ValWrapper = value;
				}
			}
		}

		/// <summary>
		/// Clears the stored custom-info texts, which are keyed by number; does nothing if none are
		/// stored.
		/// </summary>
		public void FillSingleton() {
			if (methodStrategy != null && methodStrategy._PoolWrapper != null) {
				methodStrategy._PoolWrapper.Clear();
			}
		}

		/// <summary>
		/// Returns the text stored for the number, or an empty string when there are no overrides,
		/// no texts or no entry for it.
		/// </summary>
		public string PostSingleton(int iend) {
			if (methodStrategy != null && methodStrategy._PoolWrapper != null && methodStrategy._PoolWrapper.ContainsKey(iend)) {
				return methodStrategy._PoolWrapper[iend];
			}
			return "";
		}

		public void PrepareSingleton(int last_amount, string cfg) {
			if (methodStrategy == null) {
				methodStrategy = new ConfigMethodClass();
			}
			if (methodStrategy._PoolWrapper == null) {
				methodStrategy._PoolWrapper = new Dictionary<int, string>();
			}
			methodStrategy._PoolWrapper[last_amount] = cfg;
		}

		/// <summary>
		/// Looks through the list view's columns for a header tag holding a CustomInfo mapping
		/// named for the given number, for example 2 matches "CustomInfo(2)". It expands that
		/// mapping's macro text for this file, with ResolveSingleton supplying the row's own
		/// macros. It returns an empty string for marker rows or when no column matches.
		/// </summary>
		public string StartSingleton(int instance_counter) {
			if (!PrintSingleton()) {
				return "";
			}

			// Find required Mapping
			foreach (GridViewColumn col in (strategyStrategy.FileList_view.View as GridView).Columns) {
				var data = ((GridViewColumnHeader)col.Header).Tag as GridViewColumnTagData;
				if (data == null) continue;
				Mapping mapping = data.data as Mapping;
				if (mapping == null) continue;

				if (mapping.wrapper == Mapping.Type.CustomInfo && mapping.m_Importer == $"CustomInfo({instance_counter})") {
					var macrosWrapper = new MacrosWrapper()
					{
						srcFilepath = ConcatReg(),
						AdditionalMacroshandler = ResolveSingleton,
					};
					return macrosWrapper.Expand(mapping.singleton);
				}
			}

			return "";
		}
		#endregion
		#region Additional Methods
		/// <summary>
		/// Adds the effective copy count to the printed total and records the time, for the
		/// 'printed' and 'lastprinttime' macros.
		/// </summary>
		internal void LoginSingleton() {
			m_ObjectWrapper += VerifyReg();
			m_BridgeWrapper = DateTime.Now;
		}
		#endregion
		#region Private Methods

		/// <summary>
		/// False when the row has no overrides. Otherwise it is true when the application's list of
		/// allowed settings is null, which allows them all, or when the list contains the setting's
		/// number.
		/// </summary>
		private bool CalcSingleton(WriterStrategy.Enum0 i) {
			if (!HasSeparateSettings) return false;
			List<int> definitionStrategy = (Application.Current as IssuerStatusSchema)._InvocationStrategy.databaseStrategy;
			return (definitionStrategy == null || definitionStrategy.Contains((int)i));
		}
		#endregion

		#region statico
		/// <summary>
		/// Parameterless methods used as the Action targets posted to the dispatcher.
		/// </summary>
		private void InitSingleton() {
			ResetSingleton();
		}

		private void NewSingleton() {
			IncludeSingleton();
		}

		private void PublishSingleton() {
			AwakeSingleton();
		}

		private void GetSingleton() {
			CloneSingleton();
		}

		/// <summary>
		/// Negative ids are named from the SourceTrayId enum; an id the printer does not list is
		/// shown as the number itself, for example 7 gives "7"; a listed id shows the printer's
		/// name for that source.
		/// </summary>
		private string RateSingleton(int trayId) {
			if (trayId < 0) {
				return LocalizedEnums.GetNameOf_SourceTrayId((SourceTrayId)trayId);
			} else if (!strategyStrategy.m_Event.ps.PaperSources.ContainsKey(trayId)) {
				return trayId + "";
			} else {
				return strategyStrategy.m_Event.ps.PaperSources[trayId];
			}
		}

		/// <summary>
		/// Matches the macro name regardless of case. "printed" gives the copy total, and
		/// "lastprinttime" gives the time in its default string form or an empty string if nothing
		/// was printed yet; any other name returns null.
		/// </summary>
		private string ResolveSingleton(string reference, string[] attr) {
			switch (reference.ToLowerInvariant()) {
				case "printed":
					return m_ObjectWrapper + "";
				case "lastprinttime":
					if (m_BridgeWrapper != default(DateTime))
						return m_BridgeWrapper + "";
					else
						return "";
				default:
					return null;
			}
		}
		#endregion
	}
}
