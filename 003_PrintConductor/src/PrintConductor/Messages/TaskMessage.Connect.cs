using System;
using System.Text;
using System.Windows;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Threading;
using System.Windows.Shell;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.ComponentModel;
using System.Linq;
using System.Xml.Linq;
using System.Collections.Generic;
using FolderSelect;
using System.Collections.ObjectModel;
using Microsoft.Win32;
using PrintManagement;
using PrintConductor;
using AesCryptography;
using Device.Print;
using Device.Print.Data;
using Device.Print.PJL;
using Device.Print.Lib;
using TaskProcessor.Communicator;
using PrintConductor.Visitors;
using Visitor.Print;
using Visitor.Print.Output;
using Utils;
using Utils.Hasp;
using Utils.Settings;
using Utils.Win32.API;
using Utils.Controls;
using Utils.Localization;
using T = Utils.Localization.T;
using PrintConductor.Common;
using Dictionaries = PrintConductor.Dictionaries;
using Microsoft.Win32.SafeHandles;
using System.Drawing;
using Utils.File.Policy;
using SharpCompress.Common;
using SharpCompress.Common.Rar;
using SharpCompress.Archives;
using SharpCompress.Archives.Rar;
using CLC;

namespace PrintConductor.Messages
{
	/// <summary>   The main window. </summary>
	public partial class TaskMessage : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector
	{
		/// <summary>   Window resize handler. </summary>
		private void StartComparator(object sender, SizeChangedEventArgs e)
		{
			var newVal = DestroyComparator();

			if (m_Repository != newVal)
			{
				m_Repository = newVal;
				ReadComparator();
				return;
			}
		}

		/// <summary>   Reads the comparator. </summary>
		private void ReadComparator()
		{
			// Add files btn
			MapModel(AddFiles_btn);
			AddFiles_txt.SetCurrentValue(TextBlock.TextProperty, AddFilesBtnText);

			// Add folder btn
			MapModel(AddFolder_btn);
			AddFolder_txt.SetCurrentValue(TextBlock.TextProperty, AddFolderBtnText);

			// Settings btn
			MapModel(Settings_btn);

			// Start button
			MapModel(StartButton_btn);

			Main_grid.ColumnDefinitions[0].Width = IsShortView ? new GridLength(269) : new GridLength(333);

			Left_grid.ColumnDefinitions[0].Width = IsShortView ? new GridLength(134) : new GridLength(166);
			Left_grid.ColumnDefinitions[1].Width = IsShortView ? new GridLength(134) :  new GridLength(166);

			LogoutModel(RemoveItem_btn, "Remove Item");
			LogoutModel(ClearList_btn, "Clear List");
			LogoutModel(SaveList_btn, "Export List");
			LogoutModel(LoadList_btn, "Import List");

			OnPropertyChanged("");
		}

		bool token = false;

		/// <summary>   Initializes the component. </summary>
		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		public void InitializeComponent()
		{
			if (token)
			{
				return;
			}
			token = true;
			Uri resourceLocator = new Uri("/PrintConductor;component/mainwindow.xaml", UriKind.Relative);
			System.Windows.Application.LoadComponent(this, resourceLocator);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		void IComponentConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
				case 1:
					MainWnd = (TaskMessage)target;
					MainWnd.Loaded += new RoutedEventHandler(DisableContainer);
					MainWnd.Closing += DeleteContainer;
					MainWnd.SizeChanged += new SizeChangedEventHandler(StartComparator);
					return;
				case 2:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(StartContainer);
					return;
				case 3:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(ReadContainer);
					return;
				case 4:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(EnableComparator);
					return;
				case 5:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(ComputeContainer);
					return;
				case 6:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(IncludeContainer);
					return;
				case 7:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(RemoveContainer);
					return;
				case 8:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(AssetThread);
					return;
				case 9:
					((CommandBinding)target).Executed += new ExecutedRoutedEventHandler(InstantiateContainer);
					return;
				case 10:
					this.@field = (TaskbarItemInfo)target;
					return;
				case 11:
					Main_grid = (Grid)target;
					Main_grid.Drop += new DragEventHandler(ListThread);
					return;
				case 12:
					this.BusyIndicator_prg = (BusyIndicator)target;
					return;
				case 13:
					this.Left_grid = (Grid)target;
					return;
				case 14:
					AddFiles_btn = (IconButton)target;
					AddFiles_btn.Click += new RoutedEventHandler(PopContainer);
					return;
				case 15:
					AddFiles_txt = (TextBlock)target;
					return;
				case 16:
					AddFolder_btn = (IconButton)target;
					AddFolder_btn.Click += new RoutedEventHandler(CollectContainer);
					return;
				case 17:
					AddFolder_txt = (TextBlock)target;
					return;
				case 18:
					Settings_btn = (IconButton)target;
					Settings_btn.Click += new RoutedEventHandler(DestroyContainer);
					return;
				case 19:
					Settings_txt = (TextBlock)target;
					return;
				case 20:
					StartButton_btn = (IconButton)target;
					StartButton_btn.Click += new RoutedEventHandler(FillContainer);
					return;
				case 21:
					this.Settings_pnl = (Grid)target;
					return;
				case 22:
					SelectPrinter_cbx = (ComboBox)target;
					SelectPrinter_cbx.SelectionChanged += new SelectionChangedEventHandler(VerifyComparator);
					return;
				case 23:
					PrinterProperties_btn = (IconButton)target;
					PrinterProperties_btn.Click += new RoutedEventHandler(SetupContainer);
					return;
				case 24:
					this.SettingsPLB_pnl = (Grid)target;
					return;
				case 25:
					this.SelectPrinters_cdp = (CustomDialogPickerComboBox)target;
					return;
				case 26:
					PrinterPropertiesPLB_btn = (IconButton)target;
					PrinterPropertiesPLB_btn.Click += new RoutedEventHandler(ResetContainer);
					return;
				case 27:
					this.ItemProgress_prg = (ProgressBar)target;
					return;
				case 28:
					ItemProgress_txt = (TextBlock)target;
					return;
				case 29:
					this.Right_grid = (Grid)target;
					return;
				case 30:
					TextBox_pnl = (Grid)target;
					return;
				case 31:
					TextBox_txt = (TextBlock)target;
					return;
				case 32:
					this.TextBoxPnl_prg = (ProgressBar)target;
					return;
				case 33:
					this.CloseTextBox_btn = (System.Windows.Controls.Button)target;
					this.CloseTextBox_btn.Click += new RoutedEventHandler(PostContainer);
					return;
				case 34:
					this.CustomProgress_pnl = (Grid)target;
					return;
				case 35:
					CustomProgress_txt = (TextBlock)target;
					return;
				case 36:
					this.CustomProgress_prg = (ProgressBar)target;
					return;
				case 37:
					this.CustomProgressCancel_btn = (System.Windows.Controls.Button)target;
					return;
				case 38:
					LoadingFiles_txt = (TextBlock)target;
					return;
				case 39:
					LoadingFile_txt = (TextBlock)target;
					return;
				case 40:
					this.LoadFilesPanel_prg = (ProgressBar)target;
					return;
				case 41:
					this.LoadingFiles_btn = (System.Windows.Controls.Button)target;
					this.LoadingFiles_btn.Click += new RoutedEventHandler(ExcludeContainer);
					return;
				case 42:
					this.FeaturedProductPanel = (Grid)target;
					this.FeaturedProductPanel.MouseUp += new MouseButtonEventHandler(IncludeThread);
					return;
				case 43:
					this.FeaturedProductClose_btn = (System.Windows.Controls.Button)target;
					this.FeaturedProductClose_btn.Click += new RoutedEventHandler(RemoveThread);
					return;
				case 44:
					this.FeaturedProductLogo_img = (System.Windows.Controls.ContentControl)target;
					return;
				case 45:
					this.FeaturedProduct_txt = (TextBlock)target;
					return;
				case 46:
					this.Client_pnl = (DockPanel)target;
					return;
				case 47:
					this.FileListTitle_pnl = (Grid)target;
					return;
				case 48:
					this.RemoveItem_btn = (IconButton)target;
					return;
				case 49:
					this.ClearList_btn = (IconButton)target;
					this.ClearList_btn.Click += new RoutedEventHandler(CountContainer);
					return;
				case 50:
					this.SaveList_btn = (IconButton)target;
					this.SaveList_btn.Click += new RoutedEventHandler(FlushContainer);
					return;
				case 51:
					this.LoadList_btn = (IconButton)target;
					this.LoadList_btn.Click += new RoutedEventHandler(RevertContainer);
					return;
				case 52:
					Preview_col = (ColumnDefinition)target;
					return;
				case 53:
					AdditionalPane_row = (RowDefinition)target;
					return;
				case 54:
					FileList_view = (ListView)target;
					FileList_view.ContextMenuOpening += new ContextMenuEventHandler(CustomizeThread);
					FileList_view.ContextMenuClosing += new ContextMenuEventHandler(SetThread);
					FileList_view.PreviewMouseDoubleClick += new MouseButtonEventHandler(PopThread);
					FileList_view.PreviewMouseLeftButtonDown += new MouseButtonEventHandler(OrderThread);
					FileList_view.PreviewMouseLeftButtonUp += new MouseButtonEventHandler(CollectThread);
					FileList_view.PreviewMouseMove += new MouseEventHandler(InvokeThread);
					FileList_view.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, new RoutedEventHandler(CheckComparator));
					FileList_view.SelectionChanged += new SelectionChangedEventHandler(ChangeComparator);
					return;
				case 55:
					Open_mnu = (MenuItem)target;
					Open_mnu.Click += new RoutedEventHandler(DeleteThread);
					return;
				case 56:
					Print_mnu = (MenuItem)target;
					Print_mnu.Click += new RoutedEventHandler(WriteThread);
					return;
				case 57:
					ItemSettings_mnu = (MenuItem)target;
					ItemSettings_mnu.Click += new RoutedEventHandler(AwakeThread);
					return;
				case 58:
					RemoveSelectedItems_mnu = (MenuItem)target;
					RemoveSelectedItems_mnu.Click += new RoutedEventHandler(VisitThread);
					return;
				case 59:
					RemovePrintedItems_mnu = (MenuItem)target;
					RemovePrintedItems_mnu.Click += new RoutedEventHandler(RegisterThread);
					return;
				case 60:
					ClearList_mnu = (MenuItem)target;
					ClearList_mnu.Click += new RoutedEventHandler(NewThread);
					return;
				case 61:
					ResetItemStatuses_mnu = (MenuItem)target;
					ResetItemStatuses_mnu.Click += new RoutedEventHandler(LoginThread);
					return;
				case 62:
					Insert_mnu = (MenuItem)target;
					return;
				case 63:
					((MenuItem)target).Click += new RoutedEventHandler(RateThread);
					return;
				case 64:
					ShowHideColumns_mnu = (MenuItem)target;
					return;
				case 65:
					CustomTextColumns_mnu = (MenuItem)target;
					return;
				case 66:
					((MenuItem)target).Click += new RoutedEventHandler(StopThread);
					return;
				case 67:
					CustomInfoColumns_mnu = (MenuItem)target;
					return;
				case 68:
					((MenuItem)target).Click += new RoutedEventHandler(InstantiateThread);
					return;
				case 69:
					((MenuItem)target).Click += new RoutedEventHandler(MapThread);
					return;
				case 70:
					((MenuItem)target).Click += new RoutedEventHandler(LogoutThread);
					return;
				case 71:
					((MenuItem)target).Click += new RoutedEventHandler(GetThread);
					return;
				case 72:
					OpenContainingFolder_mnu = (MenuItem)target;
					OpenContainingFolder_mnu.Click += new RoutedEventHandler(CheckThread);
					return;
				default:
					this.token = true;
					return;
				case 74:
					this.m_Predicate = (GridViewColumn)target;
					return;
				case 75:
					AdditionalPane_spt = (System.Windows.Controls.GridSplitter)target;
					return;
				case 76:
					this.History_grd = (Grid)target;
					return;
				case 77:
					this.History_view = (ListView)target;
					return;
				case 78:
					this.reg = (GridViewColumn)target;
					return;
				case 79:
					this.QuickSettings_grd = (Grid)target;
					return;
				case 80:
					this.AddNew_btn = (System.Windows.Controls.Button)target;
					this.AddNew_btn.Click += new RoutedEventHandler(PushComparator);
					return;
				case 81:
					((MenuItem)target).Click += new RoutedEventHandler(DisableComparator);
					return;
				case 82:
					((MenuItem)target).Click += new RoutedEventHandler(AssetComparator);
					return;
				case 83:
					((MenuItem)target).Click += new RoutedEventHandler(QueryComparator);
					return;
				case 84:
					this.MoveUp = (System.Windows.Controls.Button)target;
					this.MoveUp.Click += new RoutedEventHandler(PublishComparator);
					return;
				case 85:
					this.MoveDown = (System.Windows.Controls.Button)target;
					this.MoveDown.Click += new RoutedEventHandler(SetComparator);
					return;
				case 86:
					this.DeleteOper_btn = (System.Windows.Controls.Button)target;
					this.DeleteOper_btn.Click += new RoutedEventHandler(CallComparator);
					return;
				case 87:
					QSEditOper_pg = (PropertyGrid)target;
					return;
				case 88:
					Preview_spt = (System.Windows.Controls.GridSplitter)target;
					return;
				case 89:
					Preview_grd = (Grid)target;
					return;
				case 90:
					PreviewText_txt = (System.Windows.Controls.TextBlock)target;
					return;
				case 91:
					PreviewImage_grd = (Grid)target;
					return;
				case 92:
					Preview_img = (System.Windows.Controls.Image)target;
					return;
				case 93:
					PreviewDocname_txt = (System.Windows.Controls.TextBlock)target;
					return;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		void IStyleConnector.Connect(int connectionId, object target)
		{
			if (connectionId != 73)
			{
				return;
			}
			((System.Windows.Controls.Button)target).Click += new RoutedEventHandler(PrintComparator);
		}

		/// <summary>   Gets the custom text. </summary>
		/// <remarks>   2014-10-29. </remarks>
		/// <param name="setup">    The variable name. </param>
		/// <param name="attr">     The variable value. </param>
		/// <returns>   The resulting custom text. </returns>
		private string ComputeComparator(string setup, string[] attr)
		{
			string error_message;
			switch (setup.ToLowerInvariant())
			{
				default:
					error_message = null;
					break;
				case "textfree":
					if (this.m_Object.m_ItemComparator)
					{
						error_message = T._("Created by the unactivated version of");
					}
					else
					{
						error_message = "";
					}
					break;
			}
			return error_message;
		}

		/// <summary>   Includes the page template. </summary>
		/// <remarks>   2014-10-29. </remarks>
		/// <param name="def">    Type of the cover page. </param>
		/// <returns>   The found page template. </returns>
		private string IncludeComparator(CoverPageType def)
		{
			string result;
			switch (def)
			{
				case CoverPageType.AttachmentsPage:
					result = this.m_Object.AttachmentsCoverPagePageTemplate;
					break;
				case CoverPageType.FirstPage:
				case CoverPageType.JobHeaderPage:
					result = this.m_Object.CoverPageTemplate;
					break;
				case CoverPageType.LastPage:
				case CoverPageType.JobTrailerPage:
					result = this.m_Object.EndCoverPageTemplate;
					break;
				case CoverPageType.FolderPage:
					result = this. m_Object.FolderCoverPageTemplate;
					break;
				default:
					result = null;
					break;
			}
			return result;
		}

		/// <summary>   Closing event handler. </summary>
		private void RemoveComparator(object sender, CancelEventArgs e)
		{
			e.Cancel = true;
			this._List.Hide();
		}

		private void CountComparator(List<string> last)
		{
			var command = last[0];

			switch (command)
			{
				case "?":
				case "help":
					((ConsoleBase)this._Singleton).Print("=== Commands: ===\n", uint.MaxValue, 0xFF000000);
					((ConsoleBase)this._Singleton).Print("cls - clear console\n", uint.MaxValue, 0xFF000000);
					((ConsoleBase)this._Singleton).Print("test\n", uint.MaxValue, 0xFF000000);
					((ConsoleBase)this._Singleton).Print("\n", uint.MaxValue, 0xFF000000);
					break;

				case "cls":
					((ConsoleBase)this._Singleton).Cls();
					break;

				case "test":
					InsertThread();
					break;

				default:
					((ConsoleBase)this._Singleton).Warning("Illegal " + last[0] + "\n");
					break;
			}
		}

		private int FlushComparator<T>(AccountContainer  task)
		{
			return this.FileList_view.Items.IndexOf(task);
		}

		private static void RevertComparator(string last, int connection_High, int next_res, int offset_cfg2, ref MappingWatcher second3)
		{
			second3.policyWatcher = second3.policyWatcher + "<tr>\n<td>" + last + "</td>\n" + string.Format("<td>{0}</td>\n", connection_High);
			if (second3._ResolverWatcher)
			{
				second3.policyWatcher = second3.policyWatcher + string.Format("<td>{0}</td>\n", next_res) + string.Format("<td>{0}</td>\n", offset_cfg2);
			}
			second3.policyWatcher += "</tr>\n";
			if (!last.Contains(';') && !last.Contains(','))
			{
				second3.m_GetterWatcher = second3.m_GetterWatcher + string.Format("{0};{1}", last, connection_High);
			}
			else
			{
				second3.m_GetterWatcher = second3.m_GetterWatcher + string.Format("\"{0}\";{1}", last, connection_High);
			}
			if (second3._ResolverWatcher)
			{
				second3.m_GetterWatcher = second3.m_GetterWatcher + string.Format(";{0};{1}", next_res, offset_cfg2);
			}
			second3.m_GetterWatcher += "\n";
		}

		private static void ValidateModel(ref MappingWatcher ident)
		{
			ident.policyWatcher = "<!DOCTYPE html><html><head>\n" + "<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n" + "<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }" + "</style></head>\n" + "<body><table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n" + "    <tbody>\n" + "        <tr>\n" + "            <td><strong>" + T._("Document name") + "</strong></td>\n" + "            <td width=\"200\"><strong>" + T._("Estimated pages") + "</strong></td>\n";
			if (ident._ResolverWatcher)
			{
				ident.policyWatcher = ident.policyWatcher + "            <td><strong>" + T._("Color pages") + "</strong></td>\n" + "            <td><strong>" + T._("BW pages") + "</strong></td>\n";
			}
			ident.policyWatcher += "        </tr>\n";
		}

		private static void TestModel(ref MappingWatcher def)
		{
			def.m_GetterWatcher = "Document name;Estimated pages";
			if (def._ResolverWatcher)
			{
				def.m_GetterWatcher = def.m_GetterWatcher + ";Color pages;BW pages";
			}
			def.m_GetterWatcher += "\n";
		}

		/// <summary>   Removes the given task. </summary>
		/// <remarks>   2014-10-29. </remarks>
		/// <param name="instance"> The task. </param>
		private void ConcatModel(AccountContainer instance)
		{
			if (instance._ProxyContainer)
			{
				instance.ConcatAlgo().DeleteFile();
			}

			((Collection<AccountContainer>)this.FileList).Remove(instance);
		}

		/// <summary>   Initializes the count container. </summary>
		private void ForgotModel()
		{
			WPFLocalization.SetLanguage(this._Dispatcher.regComparator, "Localization");

			InitThread(in this.m_Facade.filterComparator);

			ReadComparator();
		}

		private void PrintModel()
		{
			CheckContainer();
		}

		private void EnableModel()
		{
			CheckContainer();
		}

		private bool AddModel(string param, List<FieldContainer> result, ref ProccesorWatcher res)
		{
			#region Parse slash separated params
			#region Params
			// [0] Mandatory - print source
			string fn = null;
			// [1] Optional - copies count
			string copies = null;
			// [2] Optional - source tray
			string myPaperSourceStr = null;
			// [3] Optional - custom text
			string customText = null;
			// [4] Optional - duplex mode
			string duplex = null;
			// [5] Optional - orientation
			string orientation = null;
			#endregion

			if (param.Contains("\t"))
			{
				string[] split = param.Split('\t');
				fn = split[0];
				if (split.Length >= 2)
					copies = split[1];
				if (split.Length >= 3)
					myPaperSourceStr = split[2];
				if (split.Length >= 4)
					customText = split[3];
				if (split.Length >= 5)
					duplex = split[4];
				if (split.Length >= 6)
					orientation = split[5];
			}
			else if (param.StartsWith("\""))
			{
				fn = param.Between("\"", "\"", StringComparison.InvariantCulture);
			}
			else
			{
				fn = param;
			}
			#endregion

			if (fn == null)
				return false;

			fn = fn.Trim(' ');

			if (fn.StartsWith("\""))
				fn = fn.Between("\"", "\"", StringComparison.InvariantCulture);

			List<string> cache = null;

			// Check if the file is a remote URL
			if (fn.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
			{
				cache = new List<string>(new[] { fn });
			}
			else if (fn.IsWildCard())
			{
				cache = LongDirectory.GetWildcardFiles(LongPath.GetDirectoryName(fn), LongPath.GetFileName(fn), ((TaskInvoker)this.m_Object).recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
				if (cache.IsNullOrEmpty())
					return false;
			}
			// Try to scan directories
			else if (fn.FolderExists())
			{
				cache = LongDirectory.GetFiles(fn, "*.*", ((TaskInvoker)this.m_Object).recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).ToList();
				if (cache.IsNullOrEmpty())
					return false;
			}
			else
			{
				cache = new List<string>(new string[] { SearchContainer(res.m_AttrWatcher, fn) });
			}

			// Process file collection
			foreach (var item in cache)
			{
				LongFileInfo lfi;
				bool hasInfo = LongFileInfo.TryGetFileInfo(item, out lfi);
				if (!hasInfo && !item.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
				{
					if (cache.Count == 1)
						return false;
					continue;
				}

				var field = new FieldContainer()
				{
					predicateContainer = item,
					_StateContainer = hasInfo ? lfi.Length : 0
				};

				try
				{
					field.roleContainer = lfi.LastWriteTime;
				}
				catch
				{
					field.roleContainer = DateTime.MinValue;
				}

				if (copies != null || myPaperSourceStr != null || customText != null || duplex != null || orientation != null)
				{
					field.statusContainer = new Dictionaries.CustomerContainerDic();

					int customCopies;
					if (int.TryParse(copies, out customCopies))
						field.statusContainer.reponseContainer = customCopies;

					int customTrayId;
					if (int.TryParse(myPaperSourceStr, out customTrayId))
						field.statusContainer.m_DatabaseContainer = (SourceTrayId)customTrayId;

					if (customText != null)
						field.statusContainer.m_ClassContainer = customText;

					int customDuplex;
					if (int.TryParse(duplex, out customDuplex))
						field.statusContainer.visitorContainer = (DuplexMode)customDuplex;

					int customOrientation;
					if (int.TryParse(orientation, out customOrientation))
						field.statusContainer.m_RuleContainer = (PageOrientation)customOrientation;
				}

				// Store the item
				SelectContainer(field, result);
			}
			return true;
		}

		/// <summary>   Prepare container DB field. </summary>
		/// <remarks>   2015-07-29. </remarks>
		/// <param name="param">    The parameter. </param>
		/// <param name="second">    [in,out] The export settings. </param>
		/// <returns>   A param. </returns>
		private string PrepareModel(string param, ref RefModelVisitor second)
		{
			// Let's create relative paths
			if (this._Dispatcher.m_RoleComparator._ExporterComparator)
			{
				try
				{
					param = LongPath.GetRelativePath(second.callbackWatcher, param, StringComparison.InvariantCultureIgnoreCase);
					LongPath.IsPathRooted(param);
				}
				catch (Exception xe)
				{
					((IXLogger)this.config).Error("Relative path creation error: \"" +
						param + "\" relative to \"" + second.callbackWatcher + "\": " + xe.ToString());
				}
			}
			return param;
		}

		private void ChangeModel(ref RefModelVisitor res)
		{
			ChangeContainer(string.Format("File list was exported to the \"{0}\". Saved {1} file(s)", res.errorWatcher, res._ItemWatcher));
		}

		/// <summary>   Saves the file list. </summary>
		/// <remarks>   2014-10-29. </remarks>
		/// <param name="last">   [in,out] The export settings with the path to save. </param>
		private RC VerifyModel(ref RefModelVisitor last)
		{
			try
			{
				// Test if there is a custom separator
				char csvSep = ((TaskInvoker)this.m_Object).csv_Separator.IsNullOrEmpty() ? ';' : ((TaskInvoker)this.m_Object).csv_Separator[0];

				using (var sw = new StreamWriter(last.errorWatcher, false, Encoding.UTF8))
				{
					// CSV header
					string header = "#file" + csvSep + "#info-date" + csvSep + "#info-type" + csvSep + "#info-size" + csvSep + "#info-pages" + csvSep + "#copies" + csvSep + "#pages" + csvSep + "#trayname" + csvSep + "#papersize" + csvSep + "#scale_mode" + csvSep + "#duplex" + csvSep + "#orientation" + csvSep + "#color" + csvSep + "#customtext" + csvSep;

					List<int> customTextIdx = ConnectThread();
					if (!customTextIdx.IsNullOrEmpty())
					{
						foreach (var index in customTextIdx)
						{
							header += string.Format("#customtext({0}){1}", index, csvSep);
						}
					}
					sw.WriteLine(header);

					foreach (AccountContainer  tr in this.FileList_view.Items)
					{
						if (tr.RegisterException() != RC.OK)
							continue;

						string row =
							string.Format("\"{0}\"{1}{2}{3}{4}{5}{6}{7}",
								PrepareModel(tr.ConcatAlgo(), ref last), csvSep, tr.Date_Display, csvSep, tr.Type, csvSep, tr.Size, csvSep);

						row +=
							string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}{11}{12}{13}{14}{15}{16}{17}{18}{19}",
								tr.Pages_Display, csvSep, tr.DefineAlgo(), csvSep, tr.MapAlgo(), csvSep, tr.ItemPaperSource_Display, csvSep, tr.DisableAlgo(), csvSep, tr.ResolveAlgo(),
								csvSep, tr.ItemDuplexMode_Display, csvSep, tr.ItemOrientation_Display, csvSep, tr.ItemColorMode_Display, csvSep,
								(tr.ItemCustomText != null && tr.ItemCustomText.IndexOf(csvSep) >= 0) ? "\"" + tr.ItemCustomText + "\"" : tr.ItemCustomText, csvSep);

						if (!customTextIdx.IsNullOrEmpty())
						{
							foreach (var index in customTextIdx)
							{
								string text = tr.InsertException(index);
								row += string.Format("{0}{1}", (text != null && text.IndexOf(csvSep) >= 0) ? "\"" + text + "\"" : text, csvSep);
							}
						}

						sw.WriteLine(row);
						last._ItemWatcher++;
					}
					return RC.OK;
				}
			}
			catch (Exception xe)
			{
				((IXLogger)this.config).Error(string.Format("Save file list \"{0}\" failed: {1}", last.errorWatcher, xe));
			}
			return RC.SAVE_FILE_LIST_FAILED;
		}

		private void UpdateModel()
		{
			InitModel();
		}
	}
}
