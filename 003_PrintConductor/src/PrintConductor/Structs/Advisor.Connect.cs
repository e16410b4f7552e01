/*
 * Connects the main window's markup to its code and holds helpers the window uses.
 * InitializeComponent loads the markup once, and the loader calls Connect for each numbered
 * element to store it in a field and attach handlers; a Button inside a style goes through the
 * style connector. Size changes compute a compact-layout state, keep it in a shared field, and
 * redo the layout only when that state changes. Other helpers build HTML and semicolon-separated
 * page-count reports, parse lines of an imported file list, choose cover page templates and make
 * exported paths relative.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Utils;

namespace PrintConductor.Structs {
	public partial class Advisor: System.Windows.Window, System.ComponentModel.INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector {
		/// <summary>
		/// Returns -1 while Width is NaN, 0 when the window has at least 64 units of room beyond
		/// MinWidth and MinHeight, and 1 otherwise. For example, with MinWidth 800 the needed width
		/// is 864, so a Width of 850 gives 1.
		/// </summary>
		int DestroyStrategy() {
			if (double.IsNaN(this.Width)) return -1;
			double requiredWidth = this.MinWidth + 64;
			double requiredHeight = this.MinHeight + 64;
			// A maximized window is judged by the primary screen's full size rather than by its
			// own Width and Height.
			if (this.WindowState == System.Windows.WindowState.Maximized) {
				return (!(System.Windows.SystemParameters.FullPrimaryScreenWidth < requiredWidth) && !(System.Windows.SystemParameters.FullPrimaryScreenHeight < requiredHeight)) ? 0 : 1;
			}
			return (!(this.Width < requiredWidth) && !(this.Height < requiredHeight)) ? 0 : 1;
		}

		/// <summary>
		/// Handles SizeChanged. The layout is redone only when the state crosses between values, so
		/// resizing within one state does no extra work.
		/// </summary>
		void CountStrategy(object sender, System.Windows.SizeChangedEventArgs e) {
			int state = this.DestroyStrategy();
			if (this.error != state) {
				this.error = state;
				this.FindStrategy();
			}
		}

		/// <summary>
		/// Redoes the layout for the current IsShortView value. It restyles the four large buttons,
		/// resets two labels, sets column widths and relabels the list buttons. It then raises a
		/// change for every property so that all bindings read again.
		/// </summary>
		void FindStrategy() {
			this.ListImporter(this.AddFiles_btn);
			// SetCurrentValue changes the shown text without replacing any binding on the
			// TextBlock.
			this.AddFiles_txt.SetCurrentValue(System.Windows.Controls.TextBlock.TextProperty, this.AddFilesBtnText);
			this.ListImporter(this.AddFolder_btn);
			this.AddFolder_txt.SetCurrentValue(System.Windows.Controls.TextBlock.TextProperty, this.AddFolderBtnText);
			this.ListImporter(this.Settings_btn);
			this.ListImporter(this.StartButton_btn);
			// The main column is 269 units in short view and 333 otherwise.
			this.Main_grid.ColumnDefinitions[0].Width = (this.IsShortView ? new System.Windows.GridLength(269.0) : new System.Windows.GridLength(333.0));
			// Both left columns take the same width. Two columns of 134 units give 268, which fits
			// the 269-unit main column; two of 166 units give 332, which fits 333.
			this.Left_grid.ColumnDefinitions[0].Width = (this.Left_grid.ColumnDefinitions[1].Width = (this.IsShortView ? new System.Windows.GridLength(134.0) : new System.Windows.GridLength(166.0)));
			this.ManageImporter(this.RemoveItem_btn, "Remove Item");
			this.ManageImporter(this.ClearList_btn, "Clear List");
			this.ManageImporter(this.SaveList_btn, "Export List");
			this.ManageImporter(this.LoadList_btn, "Import List");
			// An empty property name tells INotifyPropertyChanged listeners that all properties
			// may have changed.
			this.OnPropertyChanged(string.Empty);
		}

		[System.Diagnostics.DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		public void InitializeComponent() {
			if (this.@base) {
				return;
			}
			this.@base = true;
			System.Uri resourceLocator = new System.Uri("/PrintConductor;component/mainwindow.xaml", System.UriKind.Relative);
			System.Windows.Application.LoadComponent(this, resourceLocator);
		}

		[System.Diagnostics.DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target) {
			switch (connectionId) {
			case 1:
				// Id 1 is the window itself. Loaded, Closing and SizeChanged drive startup,
				// shutdown and the compact-layout check.
				this.MainWnd = (Advisor)target;
				this.MainWnd.Loaded += this.AwakeWrapper;
				this.MainWnd.Closing += this.LoginWrapper;
				this.MainWnd.SizeChanged += this.CountStrategy;
				return;
			// Cases 2 to 9 only attach Executed handlers to command bindings; the bindings
			// themselves are not kept in fields.
			case 2:
				((System.Windows.Input.CommandBinding)target).Executed += this.RemoveWrapper;
				return;
			case 3:
				((System.Windows.Input.CommandBinding)target).Executed += this.AddWrapper;
				return;
			case 4:
				((System.Windows.Input.CommandBinding)target).Executed += this.PopStrategy;
				return;
			case 5:
				((System.Windows.Input.CommandBinding)target).Executed += this.DestroyWrapper;
				return;
			case 6:
				((System.Windows.Input.CommandBinding)target).Executed += this.CountWrapper;
				return;
			case 7:
				((System.Windows.Input.CommandBinding)target).Executed += this.FindWrapper;
				return;
			case 8:
				((System.Windows.Input.CommandBinding)target).Executed += this.IncludeMapping;
				return;
			case 9:
				((System.Windows.Input.CommandBinding)target).Executed += this.CollectWrapper;
				return;
			case 10:
				this.m_Policy = (System.Windows.Shell.TaskbarItemInfo)target;
				return;
			case 11:
				this.Main_grid = (System.Windows.Controls.Grid)target;
				// Anything dropped onto the main grid is handled by CheckMapping.
				this.Main_grid.Drop += this.CheckMapping;
				return;
			case 12:
				this.BusyIndicator_prg = (Utils.Controls.BusyIndicator)target;
				return;
			case 13:
				this.Left_grid = (System.Windows.Controls.Grid)target;
				return;
			case 14:
				this.AddFiles_btn = (Utils.Controls.IconButton)target;
				this.AddFiles_btn.Click += this.PrintWrapper;
				return;
			case 15:
				this.AddFiles_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 16:
				this.AddFolder_btn = (Utils.Controls.IconButton)target;
				this.AddFolder_btn.Click += this.CancelWrapper;
				return;
			case 17:
				this.AddFolder_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 18:
				this.Settings_btn = (Utils.Controls.IconButton)target;
				this.Settings_btn.Click += this.SelectWrapper;
				return;
			case 19:
				this.Settings_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 20:
				this.StartButton_btn = (Utils.Controls.IconButton)target;
				this.StartButton_btn.Click += this.CreateWrapper;
				return;
			case 21:
				this.Settings_pnl = (System.Windows.Controls.Grid)target;
				return;
			case 22:
				this.SelectPrinter_cbx = (System.Windows.Controls.ComboBox)target;
				this.SelectPrinter_cbx.SelectionChanged += this.ValidateStrategy;
				return;
			case 23:
				this.PrinterProperties_btn = (Utils.Controls.IconButton)target;
				this.PrinterProperties_btn.Click += this.InterruptWrapper;
				return;
			case 24:
				this.SettingsPLB_pnl = (System.Windows.Controls.Grid)target;
				return;
			case 25:
				this.SelectPrinters_cdp = (Utils.Controls.CustomDialogPickerComboBox)target;
				return;
			case 26:
				this.PrinterPropertiesPLB_btn = (Utils.Controls.IconButton)target;
				this.PrinterPropertiesPLB_btn.Click += this.InvokeWrapper;
				return;
			case 27:
				this.ItemProgress_prg = (System.Windows.Controls.ProgressBar)target;
				return;
			case 28:
				this.ItemProgress_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 29:
				this.Right_grid = (System.Windows.Controls.Grid)target;
				return;
			case 30:
				this.TextBox_pnl = (System.Windows.Controls.Grid)target;
				return;
			case 31:
				this.TextBox_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 32:
				this.TextBoxPnl_prg = (System.Windows.Controls.ProgressBar)target;
				return;
			case 33:
				this.CloseTextBox_btn = (System.Windows.Controls.Button)target;
				this.CloseTextBox_btn.Click += this.ExcludeWrapper;
				return;
			case 34:
				this.CustomProgress_pnl = (System.Windows.Controls.Grid)target;
				return;
			case 35:
				this.CustomProgress_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 36:
				this.CustomProgress_prg = (System.Windows.Controls.ProgressBar)target;
				return;
			case 37:
				this.CustomProgressCancel_btn = (System.Windows.Controls.Button)target;
				return;
			case 38:
				this.LoadingFiles_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 39:
				this.LoadingFile_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 40:
				this.LoadFilesPanel_prg = (System.Windows.Controls.ProgressBar)target;
				return;
			case 41:
				this.LoadingFiles_btn = (System.Windows.Controls.Button)target;
				this.LoadingFiles_btn.Click += this.MapWrapper;
				return;
			case 42:
				this.FeaturedProductPanel = (System.Windows.Controls.Grid)target;
				this.FeaturedProductPanel.MouseUp += this.CountMapping;
				return;
			case 43:
				this.FeaturedProductClose_btn = (System.Windows.Controls.Button)target;
				this.FeaturedProductClose_btn.Click += this.FindMapping;
				return;
			case 44:
				this.FeaturedProductLogo_img = (System.Windows.Controls.ContentControl)target;
				return;
			case 45:
				this.FeaturedProduct_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 46:
				this.Client_pnl = (System.Windows.Controls.DockPanel)target;
				return;
			case 47:
				this.FileListTitle_pnl = (System.Windows.Controls.Grid)target;
				return;
			case 48:
				// This button is only stored here, with no Click handler attached; FindStrategy
				// relabels it on each layout change.
				this.RemoveItem_btn = (Utils.Controls.IconButton)target;
				return;
			case 49:
				this.ClearList_btn = (Utils.Controls.IconButton)target;
				this.ClearList_btn.Click += this.RevertWrapper;
				return;
			case 50:
				this.SaveList_btn = (Utils.Controls.IconButton)target;
				this.SaveList_btn.Click += this.PatchStrategy;
				return;
			case 51:
				this.LoadList_btn = (Utils.Controls.IconButton)target;
				this.LoadList_btn.Click += this.SortStrategy;
				return;
			case 52:
				this.Preview_col = (System.Windows.Controls.ColumnDefinition)target;
				return;
			case 53:
				this.AdditionalPane_row = (System.Windows.Controls.RowDefinition)target;
				return;
			case 54:
				this.FileList_view = (System.Windows.Controls.ListView)target;
				this.FileList_view.ContextMenuOpening += this.CloneMapping;
				this.FileList_view.ContextMenuClosing += this.FillMapping;
				this.FileList_view.PreviewMouseDoubleClick += this.SearchMapping;
				this.FileList_view.PreviewMouseLeftButtonDown += this.CollectMapping;
				this.FileList_view.PreviewMouseLeftButtonUp += this.PrintMapping;
				this.FileList_view.PreviewMouseMove += this.StopMapping;
				// AddHandler receives Click events that bubble up from any button inside the
				// list's items, because those buttons have no connection ids of their own.
				this.FileList_view.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, new System.Windows.RoutedEventHandler(this.PrintStrategy));
				this.FileList_view.SelectionChanged += this.InstantiateStrategy;
				return;
			case 55:
				this.Open_mnu = (System.Windows.Controls.MenuItem)target;
				this.Open_mnu.Click += this.PrepareMapping;
				return;
			case 56:
				this.Print_mnu = (System.Windows.Controls.MenuItem)target;
				this.Print_mnu.Click += this.StartMapping;
				return;
			case 57:
				this.ItemSettings_mnu = (System.Windows.Controls.MenuItem)target;
				this.ItemSettings_mnu.Click += this.LoginMapping;
				return;
			case 58:
				this.RemoveSelectedItems_mnu = (System.Windows.Controls.MenuItem)target;
				this.RemoveSelectedItems_mnu.Click += this.CalcMapping;
				return;
			case 59:
				this.RemovePrintedItems_mnu = (System.Windows.Controls.MenuItem)target;
				this.RemovePrintedItems_mnu.Click += this.InitMapping;
				return;
			case 60:
				this.ClearList_mnu = (System.Windows.Controls.MenuItem)target;
				this.ClearList_mnu.Click += this.NewMapping;
				return;
			case 61:
				this.ResetItemStatuses_mnu = (System.Windows.Controls.MenuItem)target;
				this.ResetItemStatuses_mnu.Click += this.PublishMapping;
				return;
			case 62:
				this.Insert_mnu = (System.Windows.Controls.MenuItem)target;
				return;
			case 63:
				((System.Windows.Controls.MenuItem)target).Click += this.GetMapping;
				return;
			case 64:
				this.ShowHideColumns_mnu = (System.Windows.Controls.MenuItem)target;
				return;
			case 65:
				this.CustomTextColumns_mnu = (System.Windows.Controls.MenuItem)target;
				return;
			case 66:
				((System.Windows.Controls.MenuItem)target).Click += this.ResolveMapping;
				return;
			case 67:
				this.CustomInfoColumns_mnu = (System.Windows.Controls.MenuItem)target;
				return;
			case 68:
				((System.Windows.Controls.MenuItem)target).Click += this.RegisterMapping;
				return;
			case 69:
				((System.Windows.Controls.MenuItem)target).Click += this.ForgotMapping;
				return;
			case 70:
				((System.Windows.Controls.MenuItem)target).Click += this.VerifyMapping;
				return;
			case 71:
				((System.Windows.Controls.MenuItem)target).Click += this.ComputeMapping;
				return;
			case 72:
				this.OpenContainingFolder_mnu = (System.Windows.Controls.MenuItem)target;
				this.OpenContainingFolder_mnu.Click += this.RateMapping;
				return;
			// Id 73 lies inside a style, so it arrives through IStyleConnector.Connect and is
			// absent from this switch.
			case 74:
				this.m_Publisher = (System.Windows.Controls.GridViewColumn)target;
				return;
			case 75:
				this.AdditionalPane_spt = (System.Windows.Controls.GridSplitter)target;
				return;
			case 76:
				this.History_grd = (System.Windows.Controls.Grid)target;
				return;
			case 77:
				this.History_view = (System.Windows.Controls.ListView)target;
				return;
			case 78:
				this._Param = (System.Windows.Controls.GridViewColumn)target;
				return;
			case 79:
				this.QuickSettings_grd = (System.Windows.Controls.Grid)target;
				return;
			case 80:
				this.AddNew_btn = (System.Windows.Controls.Button)target;
				this.AddNew_btn.Click += this.CloneStrategy;
				return;
			case 81:
				((System.Windows.Controls.MenuItem)target).Click += this.FlushStrategy;
				return;
			case 82:
				((System.Windows.Controls.MenuItem)target).Click += this.UpdateStrategy;
				return;
			case 83:
				((System.Windows.Controls.MenuItem)target).Click += this.TestStrategy;
				return;
			case 84:
				this.MoveUp = (System.Windows.Controls.Button)target;
				this.MoveUp.Click += this.LoginStrategy;
				return;
			case 85:
				this.MoveDown = (System.Windows.Controls.Button)target;
				this.MoveDown.Click += this.CalcStrategy;
				return;
			case 86:
				this.DeleteOper_btn = (System.Windows.Controls.Button)target;
				this.DeleteOper_btn.Click += this.InitStrategy;
				return;
			case 87:
				this.QSEditOper_pg = (Utils.Controls.PropertyGrid)target;
				return;
			case 88:
				this.Preview_spt = (System.Windows.Controls.GridSplitter)target;
				return;
			case 89:
				this.Preview_grd = (System.Windows.Controls.Grid)target;
				return;
			case 90:
				this.PreviewText_txt = (System.Windows.Controls.TextBlock)target;
				return;
			case 91:
				this.PreviewImage_grd = (System.Windows.Controls.Grid)target;
				return;
			case 92:
				this.Preview_img = (System.Windows.Controls.Image)target;
				return;
			case 93:
				this.PreviewDocname_txt = (System.Windows.Controls.TextBlock)target;
				return;
			}
			this.@base = true;
		}

		/// <summary>
		/// Called once for each instance of a styled element. Only id 73, a Button, gets a handler.
		/// </summary>
		[System.Diagnostics.DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target) {
			if (connectionId == 73) {
				((System.Windows.Controls.Button)target).Click += this.DefineStrategy;
			}
		}

		/// <summary>
		/// Resolves template tags. A tag other than "textfree" (matched without regard to case)
		/// returns null, which callers can tell apart from an empty result. For "textfree" it
		/// returns a localized notice when paramStrategy is set and an empty string when it is not.
		/// </summary>
		string RevertStrategy(string tag, string[] args) {
			if (tag.ToLowerInvariant() != "textfree") {
				return null;
			}
			return this.m_Event.paramStrategy ? Utils.Localization.T._("Created by the unactivated version of", string.Empty) : string.Empty;
		}

		/// <summary>
		/// Picks the template for a cover page type. Start and Separator share one template, End
		/// and ListSeparator share another, and any type without a case returns null.
		/// </summary>
		string PatchImporter(Utils.CoverPageType type) {
			string result;
			switch (type) {
			case Utils.CoverPageType.Body:
				result = this.m_Event.AttachmentsCoverPagePageTemplate;
				break;
			case Utils.CoverPageType.Start:
			case Utils.CoverPageType.Separator:
				result = this.m_Event.CoverPageTemplate;
				break;
			case Utils.CoverPageType.End:
			case Utils.CoverPageType.ListSeparator:
				result = this.m_Event.EndCoverPageTemplate;
				break;
			case Utils.CoverPageType.Folder:
				result = this.m_Event.FolderCoverPageTemplate;
				break;
			default:
				result = null;
				break;
			}
			return result;
		}

		/// <summary>
		/// Cancelling the close and hiding _Model keeps that window object alive, so it can be
		/// shown again later.
		/// </summary>
		void SortImporter(object sender, System.ComponentModel.CancelEventArgs e) {
			e.Cancel = true;
			this._Model.Hide();
		}

		/// <summary>
		/// Runs a console command named by args[0]. The list must hold at least one element,
		/// because an empty list throws ArgumentOutOfRangeException at the first index.
		/// </summary>
		void VisitImporter(System.Collections.Generic.List<string> args) {
			string command = args[0];
			if (command == "?" || command == "help") {
				this._Authentication.Print("=== Commands: ===\n", uint.MaxValue, 0xFF000000u);
				this._Authentication.Print("cls - clear console\n", uint.MaxValue, 0xFF000000u);
				this._Authentication.Print("test\n", uint.MaxValue, 0xFF000000u);
				this._Authentication.Print("\n", uint.MaxValue, 0xFF000000u);
				return;
			}
			if (command == "cls") {
				this._Authentication.Cls();
				return;
			}
			if (command == "test") {
				this.RunMapping();
				return;
			}
			// An unknown command is echoed back as a warning, and nothing else happens.
			this._Authentication.Warning("Illegal " + args[0] + "\n");
		}

		/// <summary>
		/// Returns the item's position among the list view's items, or -1 when the item is not in
		/// the list.
		/// </summary>
		int ChangeImporter<T>(PrintConductor.Common.VisitorWrapper item) {
			return this.FileList_view.Items.IndexOf(item);
		}

		void AssetImporter() {
			unchecked {
				this.@record++;
			}
			if (this.@record <= 100) {
				return;
			}
			this.m_Configuration = Math.Min(this.m_Configuration + 3, 500);
			this.@record = 0;
		}

		/// <summary>
		/// Appends one document to both reports: a table row to the HTML in m_CandidateStatus and a
		/// line to the semicolon text in _DicStatus. When contextStatus is set, both also get the
		/// color and black-and-white page counts, so their columns match the headers from
		/// DefineImporter and PopImporter.
		/// </summary>
		static void PushImporter(string documentName, int pages, int colorPages, int bwPages, ref Advisor.InvocationMethodClass report) {
			report.m_CandidateStatus = report.m_CandidateStatus + "<tr>\n" + string.Format("<td>{0}</td>\n", documentName) + string.Format("<td>{0}</td>\n", pages);
			if (report.contextStatus) {
				report.m_CandidateStatus = report.m_CandidateStatus + string.Format("<td>{0}</td>\n", colorPages) + string.Format("<td>{0}</td>\n", bwPages);
			}
			report.m_CandidateStatus += "</tr>\n";
			// A name that contains a semicolon or comma is wrapped in quotes so those characters
			// don't split it into extra fields. For example, a;b with 3 pages becomes "a;b";3.
			if (!documentName.Contains(';') && !documentName.Contains(',')) {
				report._DicStatus += string.Format("{0};{1}", documentName, pages);
			} else {
				report._DicStatus += string.Format("\"{0}\";{1}", documentName, pages);
			}
			if (report.contextStatus) {
				report._DicStatus = report._DicStatus + string.Format(";{0};{1}", colorPages, bwPages);
			}
			report._DicStatus += "\n";
		}

		/// <summary>
		/// Starts the HTML report with its header row and two or four column titles. It replaces
		/// any earlier content and leaves the table, body and html elements open so that
		/// PushImporter rows can follow.
		/// </summary>
		static void DefineImporter(ref Advisor.InvocationMethodClass report) {
			report.m_CandidateStatus = "<!DOCTYPE html><html><head>\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\n<body><table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n    <tbody>\n        <tr>\n            <td><strong>" + Utils.Localization.T._("Document name", "") + "</strong></td>\n            <td width=\"200\"><strong>" + Utils.Localization.T._("Estimated pages", "") + "</strong></td>\n";
			if (report.contextStatus) {
				report.m_CandidateStatus = report.m_CandidateStatus + "            <td><strong>" + Utils.Localization.T._("Color pages", "") + "</strong></td>\n            <td><strong>" + Utils.Localization.T._("BW pages", "") + "</strong></td>\n";
			}
			report.m_CandidateStatus += "        </tr>\n";
		}

		/// <summary>
		/// Replaces _DicStatus with the header line, so it must run before any PushImporter call or
		/// it erases the rows already added.
		/// </summary>
		static void PopImporter(ref Advisor.InvocationMethodClass report) {
			report._DicStatus = "Document name;Estimated pages";
			if (report.contextStatus) {
				report._DicStatus += ";Color pages;BW pages";
			}
			report._DicStatus += "\n";
		}

		/// <summary>
		/// When _StateWrapper is set, deletes the file at the path from ConcatReg before taking the
		/// item out of FileList.
		/// </summary>
		void ConcatImporter(PrintConductor.Common.VisitorWrapper item) {
			if (item._StateWrapper) {
				Utils.FSExtensions.DeleteFile(item.ConcatReg());
			}
			this.FileList.Remove(item);
		}

		/// <summary>
		/// Applies the language first and then redoes the layout, so button captions and widths are
		/// worked out again under the new language.
		/// </summary>
		void SetupImporter() {
			Utils.Localization.WPFLocalization.SetLanguage(this.m_Iterator.m_ExporterStrategy, "Localization");
			this.ValidateMapping(this.creator.m_ContainerStrategy);
			this.FindStrategy();
		}

		void InstantiateImporter() {
			this.RegisterWrapper();
		}

		/// <summary>
		/// Parses one line of an imported list into definitions passed to ForgotWrapper. A
		/// tab-separated line holds up to six fields: path, count, tray, text, duplex and
		/// orientation; any extra fields are ignored. Otherwise the line is a quoted or bare path.
		/// It returns false when no path is found, when a wildcard or folder yields no files, or at
		/// the first file whose info can't be read. Files handled before that failure are already
		/// added and stay added.
		/// </summary>
		bool ValidateImporter(string line, System.Collections.Generic.List<PrintConductor.Definitions.InfoImporterDef> items, ref Advisor.PublisherStatus state) {
			string path = null;
			string countField = null;
			string trayField = null;
			string textField = null;
			string duplexField = null;
			string orientationField = null;
			if (line.Contains('\t')) {
				// For example, "C:\\docs\\a.pdf\t2\t\tHello" gives count "2", an empty tray and
				// the text "Hello".
				string[] fields = line.Split('\t');
				path = fields[0];
				if (fields.Length >= 2) {
					countField = fields[1];
				}
				if (fields.Length >= 3) {
					trayField = fields[2];
				}
				if (fields.Length >= 4) {
					textField = fields[3];
				}
				if (fields.Length >= 5) {
					duplexField = fields[4];
				}
				if (fields.Length >= 6) {
					orientationField = fields[5];
				}
			} else if (line.StartsWith("\"")) {
				path = line.Between("\"", "\"", StringComparison.InvariantCulture);
			} else {
				path = line;
			}
			if (path == null) {
				return false;
			}
			// Only spaces are trimmed, so the path is then checked again for a leading quote.
			path = path.Trim(new char[] { ' ' });
			if (path.StartsWith("\"")) {
				path = path.Between("\"", "\"", StringComparison.InvariantCulture);
			}
			List<string> files;
			// The check ignores case, so https addresses are also kept as a single entry without
			// any file system lookup.
			if (path.StartsWith("http", StringComparison.InvariantCultureIgnoreCase)) {
				files = new List<string>(1) { path };
			} else if (Utils.FSExtensions.IsWildCard(path)) {
				// recurseSubfolders decides whether the wildcard and folder searches include
				// subfolders.
				files = Utils.LongDirectory.GetWildcardFiles(Utils.LongPath.GetDirectoryName(path), Utils.LongPath.GetFileName(path), this.m_Event.recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
				if (files.IsNullOrEmpty<string>()) {
					return false;
				}
			} else if (Utils.FSExtensions.FolderExists(path)) {
				files = Utils.LongDirectory.GetFiles(path, "*.*", this.m_Event.recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).ToList<string>();
				if (files.IsNullOrEmpty<string>()) {
					return false;
				}
			} else {
				// A path that is neither a wildcard nor an existing folder goes through
				// CustomizeWrapper together with state._BaseStatus.
				files = new List<string>(1) { this.CustomizeWrapper(state._BaseStatus, path) };
			}
			foreach (string file in files) {
				Utils.LongFileInfo longFileInfo;
				if (!Utils.LongFileInfo.TryGetFileInfo(file, out longFileInfo)) {
					return false;
				}
				PrintConductor.Definitions.InfoImporterDef infoImporterDef = new PrintConductor.Definitions.InfoImporterDef {
					m_ParserWrapper = file,
					m_QueueWrapper = longFileInfo.Length
				};
				// If LastWriteTime can't be read, DateTime.MinValue is stored instead and the file
				// is still imported.
				try {
					infoImporterDef.m_TaskWrapper = longFileInfo.LastWriteTime;
				} catch {
					infoImporterDef.m_TaskWrapper = DateTime.MinValue;
				}
				// A settings object is created only when the line had at least one extra field, so
				// a bare path leaves _DefinitionWrapper unset.
				if (countField != null || trayField != null || textField != null || duplexField != null || orientationField != null) {
					infoImporterDef._DefinitionWrapper = new PrintConductor.Classes.ConfigMethodClass();
					int count;
					// TryParse fails on a null or empty field, and the setting then keeps its
					// default; for example, an empty tray field sets no tray.
					if (int.TryParse(countField, out count)) {
						infoImporterDef._DefinitionWrapper.m_StructWrapper = count;
					}
					int tray;
					if (int.TryParse(trayField, out tray)) {
						infoImporterDef._DefinitionWrapper.serverWrapper = (Utils.SourceTrayId)tray;
					}
					// Text is kept even when it is an empty string, unlike the numeric fields,
					// which an empty value leaves unset.
					if (textField != null) {
						infoImporterDef._DefinitionWrapper.m_ObserverWrapper = textField;
					}
					int duplex;
					if (int.TryParse(duplexField, out duplex)) {
						infoImporterDef._DefinitionWrapper._RuleWrapper = (Utils.DuplexMode)duplex;
					}
					int orientation;
					if (int.TryParse(orientationField, out orientation)) {
						infoImporterDef._DefinitionWrapper.m_StubWrapper = (Utils.PageOrientation)orientation;
					}
				}
				this.ForgotWrapper(infoImporterDef, items);
			}
			return true;
		}

		/// <summary>
		/// When managerStrategy is set, makes the path relative to state.proccesorStatus, comparing
		/// without regard to case. If that throws, the error is logged and the path is returned as
		/// it stood.
		/// </summary>
		string QueryImporter(string path, ref Advisor.ProccesorStrategySerializer state) {
			if (this.m_Iterator._InvocationStrategy.managerStrategy) {
				try {
					path = Utils.LongPath.GetRelativePath(state.proccesorStatus, path, StringComparison.InvariantCultureIgnoreCase);
					Utils.LongPath.IsPathRooted(path);
				} catch (Exception ex) {
					this.m_Utils.Error("Relative path creation error: \"" + path + "\" relative to \"" + state.proccesorStatus + "\": " + ex.ToString());
				}
			}
			return path;
		}

		/// <summary>
		/// Reports where the list was exported and how many files were saved.
		/// </summary>
		void ReflectImporter(ref Advisor.ProccesorStrategySerializer state) {
			this.InstantiateWrapper(string.Format("File list was exported to the \"{0}\". Saved {1} file(s)", state._ProductStatus, state.helperStatus));
		}
	}
}
