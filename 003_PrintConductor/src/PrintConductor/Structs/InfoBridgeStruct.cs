/*
 * Holds one queued print item, either a file on disk or an archive entry, with its status,
 * progress counters, per-item print options and display values for a WPF list. Property changes
 * raise PropertyChanged and, unless IsSilentPrint is set, call ItemModel's RefreshList. Counters
 * and pause state are guarded by candidateClient, one static lock shared by every instance.
 * Options such as paper source are strings resolved against atomReference choice lists, with
 * m_BrokerStruct supplying fallback text. ChangeStruct starts a background worker running
 * PushStruct, which waits out pauses and signals queue descriptors.
 */
using Microsoft.Windows.Shell;
using PrintConductor.Composer;
using PrintConductor.Connections;
using PrintConductor.Mappers;
using PrintConductor.Properties;
using PrintConductor.Serialization;
using SharpCompress.Archives;
using SharpCompress.Common;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.Versioning;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Timers;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Utils;
using RuleDescriptor = PrintConductor.Properties.DicMerchantProperty;


namespace PrintConductor.Structs
{
	public partial class InfoBridgeStruct : INotifyPropertyChanged
	{
		public enum Status
		{
			Waiting,
			Running,
			Paused,
			Error,
			Completed
		}

		/// <summary>
		/// Only Pause is named; the default value 0 has no name and counts as not paused in
		/// ValidateVal.
		/// </summary>
		public enum StreamAccess : int
		{
			Pause = 1,
		}

		public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// The list refresh follows the event, so every notification, including those raised while
		/// candidateClient is held, also calls RefreshList unless IsSilentPrint is true.
		/// </summary>
		protected virtual void OnPropertyChanged(string info)
		{
			if (PropertyChanged != null)
				PropertyChanged(this, new PropertyChangedEventArgs(info));

			if (IsSilentPrint == false)
				ItemModel.Instance.RefreshList();
		}

		StreamAccess merchantClient;
		string refClient;
		string authenticationClient;
		int bridgeClient;
		string _ParameterClient;
		string factoryClient;
		string _TemplateClient;
		string m_ExporterClient;
		string m_ValueClient;
		DateTime managerClient;

		internal bool contextClient;
		internal DateTime _CreatorClient;
		public long m_TestsClient, utilsClient, baseClient, _AdapterClient;
		public FileType eventClient;
		public ERetcode rulesClient;
		public int singletonClient;
		/// <summary>
		/// Static, so this one lock serializes the accessors of all items, not just those of a
		/// single item.
		/// </summary>
		static readonly object candidateClient = new object();
		static Utils.AbortableBackgroundWorker customerClient = null;

		public Status policyClient;
		PrintConductor.Properties.InterpreterMerchantProperty _InvocationClient;

		static int m_ItemClient = 1;
		/// <summary>
		/// Icon cache shared by all items, keyed by lowercased extension plus "-Pl" while running;
		/// filled by FileIconImagePath.
		/// </summary>
		static Dictionary<string, ImageSource> m_TagClient = new Dictionary<string, ImageSource>();

		public RuleDescriptor _ResolverClient;

		static InfoBridgeStruct()
		{
			BroadcasterStruct.InterruptError();
			BroadcasterStruct.RateError();
			FieldStruct.ChangeTests();
		}

		public StreamAccess CountStruct()
		{
			lock (candidateClient)
			{
				return merchantClient;
			}
		}

		/// <summary>
		/// Raises "ImagePath" only when the value actually changes, and does so while still holding
		/// the lock, so handlers run under it.
		/// </summary>
		public void SetStruct(StreamAccess res)
		{
			lock (candidateClient)
			{
				if (merchantClient != res)
				{
					merchantClient = res;
					OnPropertyChanged("ImagePath");
				}
			}
		}

		public bool ValidateVal() {

			lock (candidateClient)
			{
				return merchantClient == StreamAccess.Pause;
			}
		}

		/// <summary>
		/// Completed items show _CreatorClient formatted as the completion text; every other status
		/// shows the waiting text from m_BrokerStruct.
		/// </summary>
		public string MailDeliveryTime_Display
		{
			get
			{
				string result = "";

				if (policyClient == Status.Completed)
				{
					result += BookingComposer.Instance.ComposeInvoice(_CreatorClient,
						captureclaimProperty.AbortableMail_MailCompletedOn);
				}
				else
				{
					result += m_BrokerStruct.MailDeliveryTime_Waiting;
				}

				return result;
			}
		}

		public static void InsertStruct()
		{
		}

		/// <summary>
		/// Drops the previous worker reference first, then starts a new worker only when
		/// AutomaticallyStartBackgroundProcessing is true; null counts as false.
		/// </summary>
		void ChangeStruct()
		{
			customerClient = null;

			if (queueDock.Instance.AutomaticallyStartBackgroundProcessing ?? false)
			{
				customerClient = new AbortableBackgroundWorker(PushStruct);
				customerClient.RunWorkerAsync();
			}
		}

		/// <summary>
		/// Loops while LockCall is non-null; each pass first waits out a pause, then, with
		/// auto-processing on, signals the inbound descriptor or creates one.
		/// </summary>
		void PushStruct(object info, DoWorkEventArgs reg)
		{
			while (queueDock.Instance.LockCall != null)
			{
				// CompareExchange with 0 and 0 never changes the flag; it acts as an atomic read,
				// and 1 means paused.
				if (Interlocked.CompareExchange(ref queueDock.Instance._SomethingError, 0, 0) == 1)
				{
					if (ItemModel.Instance.IsPaused == false)
					{
						ItemModel.Instance.IsPaused = true;
					}

					while (Interlocked.CompareExchange(ref queueDock.Instance._SomethingError, 0, 0) == 1)
					{
						// Wait while paused
						Thread.Sleep(100);
					}

					// First run if re-started
					if (ItemModel.Instance.IsPaused)
					{
						// Restarts only if IsPaused is still set after the wait, so a pause
						// cleared elsewhere meanwhile does not call StartProcessing here.
						ItemModel.Instance.IsPaused = false;

						ItemModel.Instance.StartProcessing();
					}
				}

				// Start processing only when auto-processing is enabled
				if (queueDock.Instance.AutomaticallyStartBackgroundProcessing ?? false)
				{
					AbortableMailDescriptor descriptor = queueDock.Instance.InboundInstance;
					if (descriptor == null)
					{
						// With no inbound descriptor and no entries in runnerMetricsProperty, this
						// pass signals nothing.
						if (SttTerminalsProperty.Instance.runnerMetricsProperty.Count != 0)
						{
							descriptor = queueDock.Instance.AddItemInstance();
							descriptor.NotClockEvent.Set();

							queueDock.Instance._CategoriesError = true;
						}
					}
					else
					{
						descriptor.NotClockEvent.Set();
					}
				}

				// If this is a background thread, spin until aborted
				if (Thread.CurrentThread.IsBackground == true)
				{
					// Background threads poll every 250 ms; on a foreground thread the loop makes
					// a single pass and exits.
					Thread.Sleep(250);
				}
				else
				{
					break;
				}

			} // while
		}

		public string Pages_Display
		{
			get
			{
				string res = "";

				// Items with IsPS report their page range; all others show the not-specified text.
				if (IsPS)
				{
					var skin = m_BrokerStruct.Pages;
					switch (skin)
					{
						case captureclaimProperty.PageRange.AllPages: res = m_BrokerStruct.PageRange_All; break;
						case captureclaimProperty.PageRange.SpecifyPages: res = ItemPageRange; break;
						// A PageRange value other than the two handled throws instead of falling
						// back to a default.
						default: throw new UnexpectedValueException(skin);
					}
				}
				else
				{
					res = serverrequestStruct.Properties.PrintPDF_PagesNotSpecified;
				}
				return res;
			}
		}

		public SolidColorBrush Pages_Color
		{
			get
			{
				// Items with IsPS or an empty range use the plain status color; a null range is
				// not equal to "" and takes the lighter branch.
				if (IsPS || ItemPageRange == "")
				{
					return queueDock.Instance.StatusColors[policyClient];
				}
				else
				{
					var colors = queueDock.Instance.StatusColors;
					// Averages each channel with 0xD5, moving it halfway toward 213: R = 0 gives
					// 106 and R = 255 gives 234, with alpha fixed at 255.
					return new SolidColorBrush(System.Windows.Media.Color.FromArgb(255,
						(byte)((colors[policyClient].Color.R + 0xD5) / 2),
						(byte)((colors[policyClient].Color.G + 0xD5) / 2),
						(byte)((colors[policyClient].Color.B + 0xD5) / 2)));
				}
			}
		}

		public InfoBridgeStruct(FileType fileType, LongFileInfo selection,
			int consumeroffset)
		{
			eventClient = fileType;
			available = selection.ShortName;
			// Both fields take the caller's offset here, while the other constructors store the
			// path length instead.
			analyserRef = superClient = consumeroffset;
			_ParameterClient = selection.Path;
			_TemplateClient = null;
			m_ExporterClient = selection.DateTime;
			Size = "" + selection.Size;
			m_ValueClient = selection.Archive;
		}

		public InfoBridgeStruct(FileType reference, Utils.Archive.Entry caller)
		{
			eventClient = reference;
			sectionClient = caller;

			// Name is the last segment of the entry key, and _ParameterClient holds the full key.
			available = System.IO.Path.GetFileName(caller.Key);
			analyserRef = superClient = caller.Key.Length;
			_ParameterClient = caller.Key;
			_TemplateClient = null;
			m_ExporterClient = caller.LastModifiedTime.ToString();
			m_ValueClient = Utils.BigTileCustomer.GetFilePath(caller.Key);
			Size = "" + caller.Size;
		}

		/// <summary>
		/// Builds a sample item that is paused, waiting, with no errors and default options; fields
		/// not set here keep their defaults.
		/// </summary>
		protected InfoBridgeStruct() { // DUMMY: For ReloadCommandBinding.Resources
			available = @"Sample";
			merchantClient = StreamAccess.Pause;
			policyClient = Status.Waiting;
			m_ErrorsStruct = new String[0];
			m_BrokerStruct = new PrintingOptions();
		} // DUMMY: For ReloadCommandBinding.Resources

		public static InfoBridgeStruct UpdateStruct()
		{
			return new InfoBridgeStruct();
		}

		/// <summary>
		/// Fills the item from a file on disk: C:\docs\a.pdf gives Name "a.pdf", folder C:\docs and
		/// 13 for analyserRef and superClient. FileInfo.Length throws FileNotFoundException if the
		/// file is missing.
		/// </summary>
		public void AddStruct(string task)
		{
			FileType fileType = UtilsStruct.GetFileType(task);

			available = System.IO.Path.GetFileName(task);
			eventClient = fileType;

			analyserRef = superClient = task.Length;
			_ParameterClient = task;
			_TemplateClient = null;
			m_ExporterClient = File.GetLastWriteTime(task).ToString();
			m_ValueClient = System.IO.Path.GetDirectoryName(task);
			FileInfo fi = new FileInfo(task);
			Size = "" + fi.Length;
		}

		public string Name {
			get {
				return available;
			}
			// The setter raises "Name" on every assignment, even when the value is unchanged.
			set
			{
				available = value;
				OnPropertyChanged("Name");
			}
		}

		public SolidColorBrush NameColor
		{
			get
			{
				return queueDock.Instance.StatusColors[policyClient];
			}
		}

		public string Type
		{
			get
			{
				return eventClient.ToString();
			}
			// The setter parses through StringToFileType and raises no change notification.
			set
			{
				eventClient = captureclaimProperty.StringToFileType(value);
			}
		}

		public string Size { get; set; }

		public DateTime Date { get; set; }
		public string Date_Display
		{
			get
			{
				// Formats _CreatorClient, not the Date property.
				return BookingComposer.Instance.ComposeInvoice(_CreatorClient, InvoiceFormat.General);
			}
		}

		public string Path { get; set; }

		public int FlushVal()
		{
			lock (candidateClient)
			{
				return singletonClient;
			}
		}

		/// <summary>
		/// Negative values throw, there is no upper bound, and "Progress" is raised while the lock
		/// is held.
		/// </summary>
		public void ResolveVal(int lengthitem)
		{
			lock (candidateClient)
			{
				if (lengthitem < 0)
				{
					throw new ArgumentOutOfRangeException("lengthitem", "" + lengthitem, "Must be >= 0");
				}

				singletonClient = lengthitem;
				OnPropertyChanged("Progress");
			}
		}

		/// <summary>
		/// _InvocationClient is assigned by PrepareVal; while it is still null this call throws
		/// NullReferenceException.
		/// </summary>
		public string RunVal()
		{
			lock (candidateClient)
			{
				return _InvocationClient.GetString();
			}
		}

		/// <summary>
		/// Rejects null with ArgumentNullException and "" with ArgumentOutOfRangeException, then
		/// parses the text with NewFromString.
		/// </summary>
		public void PrepareVal(string res)
		{
			lock (candidateClient)
			{
				if (res == null) { throw new ArgumentNullException("value"); }
				if (res.Length == 0) { throw new ArgumentOutOfRangeException("value", "value.Length", "Must be > 0"); }
			}

			_InvocationClient = captureclaimProperty.NewFromString(res);
		}

		public string Archive { get; set; }
		public DataTemplate StatusImagePath {
			get {
				ImageControl resourceImage;
				string resourceString;
				switch (policyClient) {
					case Status.Waiting: resourceImage = ImageControl.StatusWaiting; break;
					case Status.Running: resourceImage = ImageControl.StatusRunning; break;
					case Status.Paused: resourceImage = ImageControl.StatusPaused; break;
					case Status.Error: resourceImage = ImageControl.StatusError; break;
					case Status.Completed: resourceImage = ImageControl.StatusCompleted; break;
					default: throw new UnexpectedValueException(policyClient);
				}

				resourceString = resourceImage.Path();

				// The lookup uses as, so a missing key or a resource that is not a DataTemplate
				// gives null.
				return Application.Current.Resources[resourceString] as DataTemplate;
			} // get
		} // StatusImagePath

		/// <summary>
		/// Joins the non-null entries of ErrorDetailsList with Environment.NewLine: {"aa", null,
		/// "bb"} gives "aa" and "bb" on two lines, and a null list gives "".
		/// </summary>
		public string ErrorText
		{
			get
			{
				string res = "";

				string[] errorDetails = ErrorDetailsList;
				if (errorDetails != null)
				{
					foreach (string str in errorDetails) // "aa\nbb"
					{
						if (str != null)
						{
							if (res.Length > 0) { res += Environment.NewLine; }
							res += str;
						}
					}
				}

				return res;
			}
		}

		public string ErrorRowHeight
		{
			get
			{
				// Rows are length / 60 + 1 with integer division: length 0 or 59 gives 21, length
				// 60 gives 42, and length 130 gives 63.
				int rows = (ErrorText.Length + 60) / 60;
				return "" + (21 * rows);
			}
		}

		public Visibility ErrorDetailsBtnVisibility
		{
			get
			{
				Visibility res = Visibility.Collapsed;

				if (policyClient == Status.Error)
				{
					// Visible only in the Error status with more than one detail; ErrorDetailsList
					// must then be non-null, since its Length is read.
					res = ErrorDetailsList.Length > 1 ? Visibility.Visible : Visibility.Collapsed;
				}

				return res;
			}
		}

		public ImageSource FileIconImagePath
		{
			get
			{
				ImageSource res = null;

				// For example, "Report.PDF" gives ".pdf", or ".pdf-Pl" while running.
				string key = System.IO.Path.GetExtension(Name).ToLower()
					+
					(policyClient == Status.Running ?
						"-Pl" // PL: PrinterLanguage
						: 		 "");

				if (m_TagClient.ContainsKey(key) == false)
				{
					// The four listed keys match only without the "-Pl" suffix, so a running
					// ".xml" item passes false.
					res = captureclaimProperty.GetIconImageSource(
						key == ".adb" || key == ".ditamap" || key == ".dita" || key == ".xml",
						((RuleDescriptor)GetAbortableDescriptor()).compendiaCallback);

					// A null icon is not cached, so the next read tries again; a cached icon is
					// reused by every item with the same key.
					if (res != null)
					{
						m_TagClient[key] = res;
					}
				}
				else
				{
					res = m_TagClient[key];
				}

				return res;
			}
		}

		public bool HasSeparateSettings
		{
			get
			{
				return true;
			}
		}

		/// <summary>
		/// Returns the value StopVal stores, read under the lock.
		/// </summary>
		public int DestroyVal()
		{
			int retval;

			lock (candidateClient)
			{
				retval = bridgeClient;
			}

			return retval;
		}

		/// <summary>
		/// Accepts 0 through directiveClient.paginationProxy inclusive; the exception messages name
		/// the parameter pagesCompleted.
		/// </summary>
		public void StopVal(int resLow)
		{
			lock (candidateClient)
			{
				if (resLow < 0) { throw new ArgumentOutOfRangeException("pagesCompleted", "" + resLow, "Must be >= 0"); }
				if (resLow > directiveClient.paginationProxy) { throw new ArgumentOutOfRangeException("pagesCompleted", "" + resLow, "Must be <= " + directiveClient.paginationProxy); }

				bridgeClient = resLow;
			}
		}

		public string ItemCopies_Display
		{
			get
			{
				string str = ItemCopies;
				// A null or empty per-item value falls back to the default text in m_BrokerStruct.
				return (str == null || str.Length <= 0) ? m_BrokerStruct["ItemCopies"] : str;
			}
		}

		/// <summary>
		/// _TemplateClient is null after construction and after AddStruct until CallVal sets it.
		/// </summary>
		public string DisableVal()
		{
			lock (candidateClient) {
				return _TemplateClient;
			} // lock
		} // DisableVal

		public void CallVal(string res) {
			lock (candidateClient) {
				_TemplateClient = res;
			} // lock
		} // CallVal

		public string ItemPageRange_Display
		{
			get
			{
				string str = ItemPageRange;
				return (str == null || str.Length <= 0) ? m_BrokerStruct["ItemPageRange"] : str;
			}
		}

		/// <summary>
		/// ItemPaperSource holds either a 1-based position or a tray name: "2" gives
		/// InputTrayChoices[1], "0" or a number past the end gives null, and text is matched with
		/// culture-sensitive CompareTo.
		/// </summary>
		public SourceTrayId MapVal()
		{
			SourceTrayId res = null;

			string itemPaperSource = ItemPaperSource;

			if (itemPaperSource != null && itemPaperSource.Length > 0)
			{
				if (Int32.TryParse(itemPaperSource, out int idx))
				{
					if (idx >= 1 && idx <= atomReference.InputTrayChoices.Length)
					{
						res = atomReference.InputTrayChoices[idx - 1];
					}
				}
				else
				{
					foreach (var item in atomReference.InputTrayChoices)
					{
						if (itemPaperSource.CompareTo(item.Name) == 0)
						{
							res = item;
							break;
						}
					}
				}
			}

			return res;
		}

		public void ComputeVal(SourceTrayId config)
		{
			// Stores the tray's Id, which MapVal reads back as a 1-based position, so the same
			// tray resolves only when its Id equals its position; null stores "".
			ItemPaperSource = config != null ? "" + config.Id : "";
		}

		public string ItemPaperSource_Display
		{
			get
			{
				SourceTrayId source = MapVal();
				return (source != null) ? source.Name : m_BrokerStruct["ItemPaperSource"];
			}
		}

		/// <summary>
		/// Same lookup as MapVal, over PaperSizeChoices.
		/// </summary>
		public PaperSizeId ResetVal()
		{
			PaperSizeId res = null;

			string itemPaperSize = ItemPaperSize;

			if (itemPaperSize != null && itemPaperSize.Length > 0)
			{
				if (Int32.TryParse(itemPaperSize, out int idx))
				{
					if (idx >= 1 && idx <= atomReference.PaperSizeChoices.Length)
					{
						res = atomReference.PaperSizeChoices[idx - 1];
					}
				}
				else
				{
					foreach (var item in atomReference.PaperSizeChoices)
					{
						if (itemPaperSize.CompareTo(item.Name) == 0)
						{
							res = item;
							break;
						}
					}
				}
			}

			return res;
		}

		public void ForgotVal(PaperSizeId param)
		{
			ItemPaperSize = param != null ? "" + param.Id : "";
		}

		public string ItemPaperSize_Display
		{
			get
			{
				PaperSizeId psId = ResetVal();
				return (psId != null) ? psId.Name : m_BrokerStruct["ItemPaperSize"];
			}
		}

		/// <summary>
		/// Same lookup as MapVal, over DuplexModeChoices.
		/// </summary>
		public DuplexMode RateVal()
		{
			DuplexMode res = null;

			string itemDuplexMode = ItemDuplexMode;

			if (itemDuplexMode != null && itemDuplexMode.Length > 0)
			{
				if (Int32.TryParse(itemDuplexMode, out int idx))
				{
					if (idx >= 1 && idx <= atomReference.DuplexModeChoices.Length)
					{
						res = atomReference.DuplexModeChoices[idx - 1];
					}
				}
				else
				{
					foreach (var item in atomReference.DuplexModeChoices)
					{
						if (itemDuplexMode.CompareTo(item.Name) == 0)
						{
							res = item;
							break;
						}
					}
				}
			}

			return res;
		}

		public void PostVal(DuplexMode first)
		{
			ItemDuplexMode = first != null ? "" + first.Id : "";
		}

		public string ItemDuplexMode_Display
		{
			get
			{
				DuplexMode modeId = RateVal();
				return (modeId != null) ? modeId.Name : m_BrokerStruct["ItemDuplexMode"];
			}
		}

		/// <summary>
		/// Same lookup as MapVal, over PageOrientationChoices.
		/// </summary>
		public PageOrientation LoginVal()
		{
			PageOrientation res = null;

			string itemOrientation = ItemOrientation;

			if (itemOrientation != null && itemOrientation.Length > 0)
			{
				if (Int32.TryParse(itemOrientation, out int idx))
				{
					if (idx >= 1 && idx <= atomReference.PageOrientationChoices.Length)
					{
						res = atomReference.PageOrientationChoices[idx - 1];
					}
				}
				else
				{
					foreach (var item in atomReference.PageOrientationChoices)
					{
						if (itemOrientation.CompareTo(item.Name) == 0)
						{
							res = item;
							break;
						}
					}
				}
			}

			return res;
		}

		public void ListVal(PageOrientation param)
		{
			ItemOrientation = param != null ? "" + param.Id : "";
		}

		public string ItemOrientation_Display
		{
			get
			{
				PageOrientation entry = LoginVal();
				// The fallback key here is "ItemPageOrientation", not "ItemOrientation".
				return (entry != null) ? entry.Name : m_BrokerStruct["ItemPageOrientation"];
			}
		}

		/// <summary>
		/// Same lookup as MapVal, over PrinterColorModeChoices.
		/// </summary>
		public PrinterColorMode CalculateVal()
		{
			PrinterColorMode res = null;

			string itemColorMode = ItemColorMode;

			if (itemColorMode != null && itemColorMode.Length > 0)
			{
				if (Int32.TryParse(itemColorMode, out int idx))
				{
					if (idx >= 1 && idx <= atomReference.PrinterColorModeChoices.Length)
					{
						res = atomReference.PrinterColorModeChoices[idx - 1];
					}
				}
				else
				{
					foreach (var item in atomReference.PrinterColorModeChoices)
					{
						if (itemColorMode.CompareTo(item.Name) == 0)
						{
							res = item;
							break;
						}
					}
				}
			}

			return res;
		}

		public void PublishVal(PrinterColorMode colorMode)
		{
			ItemColorMode = colorMode != null ? "" + colorMode.Id : "";
		}

		public string ItemColorMode_Display
		{
			get
			{
				PrinterColorMode colorModeId = CalculateVal();
				return (colorModeId != null) ? colorModeId.Name : m_BrokerStruct["ItemColorMode"];
			}
		}

		string itemCustomText;

		public string ItemCustomText
		{
			get
			{
				return itemCustomText;
			}
			set
			{
				// Raises "ItemCustomText" only when the text actually changes.
				if (itemCustomText != value)
				{
					itemCustomText = value;
					OnPropertyChanged("ItemCustomText");
				}
			}
		}
	} // class InfoBridgeStruct : INotifyPropertyChanged

} // namespace PrintConductor.Structs
