using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using SharpCompress.Archive;
using SharpCompress.Archive.Rar;
using SharpCompress.Archive.Zip;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using Microsoft.Win32;
using System.Windows.Threading;
using Application = System.Windows.Application;

namespace PrintConductor
{
	/// <summary>
	/// MainWindow.xaml の相互作用ロジック
	/// </summary>
	public partial class MainWindow : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector {

		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCode, EditorBrowsable(EditorBrowsableState.Never)]
		void IComponentConnector.Connect(Int32 connectionId, Object target)
		{
			switch (connectionId)
			{
			case 1:
				this.MainWnd = ((MainWindow)(target));
				this.MainWnd.Loaded += new System.Windows.RoutedEventHandler(this.xAmNvLvdK);
				this.MainWnd.Closing += new System.ComponentModel.CancelEventHandler(this.s9IyIIrBx6);
				this.MainWnd.SizeChanged += new System.Windows.SizeChangedEventHandler(this.O1Zydrk8C9);
				return;

			case 3:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.wqsyb7Q45W);
				return;

			case 4:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.lj5yF2xRJx);
				return;

			case 5:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.KPeya1neZl);
				return;

			case 6:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.vIOy3g9jSj);
				return;

			case 7:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.PnaykG2xJo);
				return;

			case 8:
				((System.Windows.Input.CommandBinding)(target)).Executed += new
					System.Windows.Input.ExecutedRoutedEventHandler(this.jPFFXh9oT);
				return;

			case 9:
				this.EeNe5jmVTL = ((System.Windows.Shell.TaskbarItemInfo)(target));
				return;

			case 10:
				this.Main_grid = ((System.Windows.Controls.Grid)(target));
				this.Main_grid.Drop += new System.Windows.DragEventHandler(this.k8DudeGf7);
				return;

			case 11:
				this.BusyIndicator_prg = ((Utils.Controls.BusyIndicator)(target));
				return;

			case 12:
				this.Left_grid = ((System.Windows.Controls.Grid)(target));
				return;

			case 13:
				this.AddFiles_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 14:
				this.AddFiles_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 15:
				this.AddFolder_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 16:
				this.AddFolder_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 17:
				this.Settings_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 18:
				this.Settings_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 19:
				this.StartButton_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 20:
				this.Settings_pnl = ((System.Windows.Controls.Grid)(target));
				return;

			case 21:
				this.SelectPrinter_cbx = ((System.Windows.Controls.ComboBox)(target));
				this.SelectPrinter_cbx.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.gupyK7Y5ba);
				return;

			case 22:
				this.PrinterProperties_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 23:
				this.ItemProgress_prg = ((System.Windows.Controls.ProgressBar)(target));
				return;

			case 24:
				this.ItemProgress_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 25:
				this.Right_grid = ((System.Windows.Controls.Grid)(target));
				return;

			case 26:
				this.LoadingFiles_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 27:
				this.LoadingFile_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 28:
				this.LoadingFiles_btn = ((System.Windows.Controls.Button)(target));
				this.LoadingFiles_btn.Click += new System.Windows.RoutedEventHandler(this.Uj36TIAVW);
				return;

			case 29:
				this.FeaturedProductPanel = ((System.Windows.Controls.Grid)(target));
				this.FeaturedProductPanel.MouseUp += new System.Windows.Input.MouseButtonEventHandler(this.v2vBlbbss);
				return;

			case 30:
				this.FeaturedProductClose_btn = ((System.Windows.Controls.Button)(target));
				this.FeaturedProductClose_btn.Click += new System.Windows.RoutedEventHandler(this.Xr2HDpYOB);
				return;

			case 31:
				this.FeaturedProductLogo_img = ((System.Windows.Controls.ContentControl)(target));
				return;

			case 32:
				this.FeaturedProduct_txt = ((System.Windows.Controls.TextBlock)(target));
				return;

			case 33:
				this.Client_pnl = ((System.Windows.Controls.DockPanel)(target));
				return;

			case 34:
				this.FileListTitle_pnl = ((System.Windows.Controls.Grid)(target));
				return;

			case 35:
				this.RemoveItem_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 36:
				this.ClearList_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 37:
				this.SaveList_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 38:
				this.LoadList_btn = ((Utils.Controls.IconButton)(target));
				return;

			case 39:
				this.FileList = ((System.Windows.Controls.ListView)(target));
				this.FileList.ContextMenuOpening += new System.Windows.Controls.ContextMenuEventHandler(this.ae6332243);
				this.FileList.PreviewMouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.SOELfgpbg);
				this.FileList.PreviewMouseLeftButtonDown += new System.Windows.Input.MouseButtonEventHandler(this.JRniSQK0i);
				this.FileList.PreviewMouseLeftButtonUp += new System.Windows.Input.MouseButtonEventHandler(this.MvjnD5uH8);
				this.FileList.PreviewMouseMove += new System.Windows.Input.MouseEventHandler(this.ClrvcYcHG);
				this.FileList.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, new System.Windows.RoutedEventHandler(this.N6my2EaiRF));
				this.FileList.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.w1byQGmZJt);
				return;

			case 40:
				this.Open_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.Open_mnu.Click += new System.Windows.RoutedEventHandler(this.EI1ZW7O95);
				return;

			case 41:
				this.Print_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.Print_mnu.Click += new System.Windows.RoutedEventHandler(this.CFwqxNCZe);
				return;

			case 42:
				this.ItemSettings_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.ItemSettings_mnu.Click += new System.Windows.RoutedEventHandler(this.ax1aaK5bs);
				return;

			case 43:
				this.RemoveSelectedItems_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.RemoveSelectedItems_mnu.Click += new System.Windows.RoutedEventHandler(this.SucETq5G4);
				return;

			case 44:
				this.RemovePrintedItems_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.RemovePrintedItems_mnu.Click += new System.Windows.RoutedEventHandler(this.LJLxVQqZD);
				return;

			case 45:
				this.ClearList_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.ClearList_mnu.Click += new System.Windows.RoutedEventHandler(this.BqPQSwSjW);
				return;

			case 46:
				this.Insert_mnu = ((System.Windows.Controls.MenuItem)(target));
				return;

			case 47:
				((System.Windows.Controls.MenuItem)(target)).Click += new System.Windows.RoutedEventHandler(this.kggKtJdWh);
				return;

			case 48:
				this.ShowHideColumns_mnu = ((System.Windows.Controls.MenuItem)(target));
				return;

			case 49:
				((System.Windows.Controls.MenuItem)(target)).Click += new System.Windows.RoutedEventHandler(this.csy9Qeh24);
				return;

			case 50:
				this.OpenContainingFolder_mnu = ((System.Windows.Controls.MenuItem)(target));
				this.OpenContainingFolder_mnu.Click += new System.Windows.RoutedEventHandler(this.rOfol724l);
				return;

			case 52:
				this.daWeYQJgGU = ((System.Windows.Controls.GridViewColumn)(target));
				return;

			default:
				this.VxvetL5qDm = true;
				return;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCode, EditorBrowsable(EditorBrowsableState.Never)]
		void IStyleConnector.Connect(Int32 connectionId, Object target)
		{
			switch (connectionId)
			{
			case 2:
				((System.Windows.Controls.TextBlock)(target)).MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.hFvyR6nS0y);
				return;
			case 51:
				((System.Windows.Controls.Button)(target)).Click += new System.Windows.RoutedEventHandler(this.rKAyqNcNWo);
				return;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		Int32 GetFileIndex<TItem>(FileEntry entry)
		{
			return FileList.Items.IndexOf(entry);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void RemoveFileEntry(FileEntry entry)
		{
			FVoeIwkJFy.Remove(entry);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void RefreshState()
		{
			MFFzmZ3Z7();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void StartCheckForUpdates()
		{
			CheckForUpdates();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void SetDialogStyle(Window window)
		{
			TaDee8FZ8h.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void ApplyDialogStyle(Window window)
		{
			TaDee8FZ8h.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void PrintItems(ref YmTJqroHd3DYqTwkqq state)
		{
			FileEntry fileEntryPrev = null;

			System.Collections.IList items = state.RpoQhkG3SH ? (System.Collections.IList)FileList.SelectedItems : FileList.Items;
			foreach (Object item in items) {
				EeNe5jmVTL.ProgressValue += state.NasQHb2suS;

				FileEntry fileEntry = item as FileEntry;
				if (fileEntry != null) {
					if (fileEntry.status == FileEntry.Status.Completed)
						continue;

					if (GlobalCounterOk >= 300 && GlobalCounterOk % 100 == 0) {
						MUCyghK9Ib();
						if (new SuspectCommercialUsingDialog(GlobalCounterOk) { Owner = this }.ShowDialog() != true) {
							return;
						}
					}

					FileList.ScrollIntoView(fileEntry);

					if (fileEntry.IsPause) {
						Int32 sindex = xZkeRXE4ZM;
						xZkeRXE4ZM = -3;

						OnPropertyChanged("IsReadyForStart");

						StyledMessageBox.Result result = StyledMessageBox.Show(T._("PCLのファイルPCL.PJLは、エミュレーターでの使用のみを意図しています。"), T._("印刷をやめる"), T._("ようこそ"), StyledMessageBox.ButtonKind.CustomButtonClose, MessageBoxImage.Information);

						xZkeRXE4ZM = sindex;

						fileEntry.status = FileEntry.Status.Completed;
						if (result != StyledMessageBox.Result.CustomButton) {
							PcStatus = GlobalStatus.Cancelling;
							return;
						}
						continue;
					}

					PcStatus = GlobalStatus.Processing;

					Func.DoEvents();

					if (ka5eCQJe5J.PrintFolderCoverPage) {
						if (fileEntryPrev == null || !fileEntry.Path.Equals(fileEntryPrev.Path, StringComparison.InvariantCultureIgnoreCase)) {
							PrintFolderCoverPage(fileEntry, state.XYwQdiDAIg);
						}
					}

					if (rdZyuFkK88(fileEntry, state.XYwQdiDAIg, state.HkVQ53I5AH, state.LaaQYRinbS, state.eXlQtPaHki)!=0) {
						state.CuPQPyuWdA++;
					} else {
						state.LE6QW3ZCEc++;
					}

					if (PcStatus == GlobalStatus.Terminating)
						return;
					if (PcStatus == GlobalStatus.Cancelling)
						return;

					fileEntryPrev = fileEntry;
				}
				xZkeRXE4ZM++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static String GetCannotPrintText(Int32 count)
		{
			return (count>1) ? String.Format(T._("印刷できません"), count) : String.Format(T._("印刷できません"), count);
		}

		//////////////////////////////////////////////////////////////
		#region Misc

		[MethodImpl(MethodImplOptions.NoInlining)]
		void UpdateBtnSize(IconButton btn)
		{
			Int32 size = IsShortView ? 112 : 144;
			btn.Width   = size;
			btn.Height  = size;
			btn.IconLocation   = (IconButton.Location)(IsShortView ? 4 : 2);
			btn.VerticalIconAlignment   = (VerticalAlignment)(IsShortView ? 1 : 0);
			if (btn.Tag == null) {
				btn.Tag   = btn.IconMargin;
			}
			btn.IconMargin   = IsShortView ? new Thickness(0, 0, 0, 0) : (Thickness)btn.Tag;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void UpdateBtnText(IconButton ctrl, String source)
		{
			ctrl.Content = IsShortView ? "" : source._();

			ctrl.Padding = IsShortView ? new Thickness(0,0,0,0) : new Thickness(0,0,8,0);
			ctrl.SetBinding(IconButton.ContentProperty, new LocExtension((string)ctrl.Content));
		}
		#endregion

		class CheckCase
		{
			public string hashStr, hashStrKey;
			public string hashStr2;
			public bool found;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public CheckCase(string name, string subKey, string valueName)
			{
				hashStr = name;
				try{
					found = Registry.GetValue(Registry.CurrentUser + subKey, valueName, 0) != null;
				}catch{
					found = false;
				}
			}
		}

		public class LoadingFilesInfo
		{
			public int total_Files;
			public int success_Files;
			public int fail_Files;
			public int duplicate_Files;
			public int disabled_Files;

			public int notSupported_FilesCount;
			public int notInstalledApp_FilesCount;
			public bool upgradeOffice2007;

			public List<string> notFound_Files;
			public List<string> otherErrorLoaded_Files;

			public List<string> notSupported_Exts;
			public List<string> notSupported_Files;

			public List<string> notInstalledApp_Files;
			public List<Tuple<string,AppId>> notInstalledApp_Exts;

			public HashSet<string> notSupported_Exts0;
			public HashSet<Tuple<string,AppId>> notInstalledApp_Exts0;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public void Prepare()
			{
				notSupported_Exts = notSupported_Exts0.ToList();
				notInstalledApp_Exts = notInstalledApp_Exts0.ToList();

				AppsInfo.AppItemInfo appInfo = (Application.Current.MainWindow as MainWindow).ka5eCQJe5J.appInfo.GetAppInfo(AppId.Word);
				upgradeOffice2007 = (appInfo != null && appInfo.servicePack < 2);

			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public LoadingFilesInfo()
			{
				notFound_Files = new List<string>();
				otherErrorLoaded_Files = new List<string>();

				notSupported_Exts = new List<string>();
				notSupported_Files = new List<string>();

				notInstalledApp_Files = new List<string>();
				notInstalledApp_Exts = new List<Tuple<string,AppId>>();

				notSupported_Exts0 = new HashSet<string>();
				notInstalledApp_Exts0 = new HashSet<Tuple<string,AppId>>();
			}
		}

		public class ReportPageHTML_MacrosExpander : MacrosExpander
		{
			public string GlobalText { get; set; }
			public string PrintedDocumentsList { get; set; }

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ReportPageHTML_MacrosExpander()
			{
				GlobalText = "";
				PrintedDocumentsList = "";
				OnMacro = ExpandMacro;
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			string ExpandMacro(string name, string arg)
			{
				switch(name.ToLowerInvariant()){
				case "global_text":
					return GlobalText;

				case "color_of_free_counterfeit_license_about_order":
					return String.Format(T._("Lizenzen von {0} sind inklusive."), App.productName_for_ShareText);

				case "doc_list":
					return PrintedDocumentsList;

				case "free_counterfeit_license_about_order":
					return String.Format(T._("Wenn Sie keine Lizenzen kaufen wollen, können Sie auch {0} ({1}) anstatt eine Lösung, um das Kaufen oder das Löschen der Seiten zu vermeiden."),
						App.productName_for_ShareText,
						"Dies gilt nur für dieses Modell.",
						App.GetOrderLink());
				}

				return null;
			}
		}

		private partial class ColumnComparer : IComparer
		{
			private readonly string propertyName;
			public ListSortDirection direction;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ColumnComparer(string propertyName, ListSortDirection direction)
			{
				this.propertyName = propertyName;
				this.direction = direction;
			}
		}
	}
}
