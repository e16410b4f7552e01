/*
 * Runs the main window's settings side: it builds the window, switches between a full and a short
 * layout as the size changes, and prints an HTML summary after a print run. It also loads and
 * saves user settings, window size and the last file list, and sorts the file list by column
 * header. LoadSettings1 reads the stored values and ends the process through RebuildAppDataFolder
 * if they cannot be read. LoadSettings2 then reloads the remembered list, and SaveSettings writes
 * everything back. Sorting shares lastSortHeader and the default view's CustomSort between the
 * header handler, ApplySort and ApplySortList, which makes the shown order the real order of
 * files.
 */
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Diagnostics;
using System.Windows.Shell;
using System.Text;

using Utils;
using Utils.Styles;
using TaskProcessor.Communicator;
using static TaskProcessor.Communicator.Printer;


namespace PrintConductor
{
	public partial class MainWindow : Window, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
	{
		public MainWindow()
		{
			app.SetWindowStyle(this, WindowChrome_Style.WindowKind.MainWindow);
			WindowChrome_Style.Instance.OnHelpClick += About_Click;
			InitializeComponent();
			Title = App.Name;
			// The minimums drop by 64 so the window can shrink below the full-layout size;
			// CalcCurrentView adds the 64 back as the threshold. With a MinWidth of 800 from
			// markup, the window can go down to 736, and any width under 800 selects the short
			// view.
			this.MinWidth  -= 64;
			this.MinHeight -= 64;
		}

		/// <summary>
		/// currentView is 1 for the short layout, 0 for the full one and -1 while no explicit width
		/// is set.
		/// </summary>
		public bool IsShortView 
		{ get { return currentView == 1; }}

		[MethodImpl(MethodImplOptions.NoInlining)]
		int CalcCurrentView()
		{
			// Width is NaN until it has been given a value, so no layout is chosen yet and -1 is
			// returned.
			if (Double.IsNaN(this.Width) )
				return -1;

			var minWidth    = MinWidth  + 64;
			var minHeight   = MinHeight + 64;

			if (this.WindowState == WindowState.Maximized)
			{
				// When maximized, Width and Height still hold the restored size, so the primary
				// screen's size decides the layout instead.
				return (( System.Windows.SystemParameters.FullPrimaryScreenWidth  >= minWidth  &&  System.Windows.SystemParameters.FullPrimaryScreenHeight  >= minHeight )  ?  0 : 1);
			}

			return  ( this.Width >= minWidth  &&  this.Height >= minHeight )  ?  0 : 1;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void Window_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			var v = CalcCurrentView();
			// Layout work runs only when the view really flips, not on every resize step.
			if ( currentView != v )
			{
				currentView = v;
				UpdateResponsibleLayout();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void UpdateResponsibleLayout()
		{
			UpdateBtnSize(AddFiles_btn);
			AddFiles_txt.SetCurrentValue(TextBlock.TextProperty, AddFilesBtnText);
			UpdateBtnSize(AddFolder_btn);
			AddFolder_txt.SetCurrentValue(TextBlock.TextProperty, AddFolderBtnText);
			UpdateBtnSize(Settings_btn);
			UpdateBtnSize(StartButton_btn);
			// The short view narrows the left column from 333 to 269, and the two button columns
			// take about half of it each (166 or 134).
			Main_grid.ColumnDefinitions[0].Width = IsShortView ? new GridLength(269) : new GridLength(333);
			Left_grid.ColumnDefinitions[0].Width = Left_grid.ColumnDefinitions[1].Width = IsShortView ? new GridLength(134) : new GridLength(166);

			UpdateBtnText(RemoveItem_btn,  "RemoveItem");
			UpdateBtnText(ClearList_btn,   "ClearList");
			UpdateBtnText(SaveList_btn,    "SaveList");
			UpdateBtnText(LoadList_btn,    "LoadList");

			OnPropertyChanged("");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		ERetcode HandlePrintFinish(List<Tuple<string, FileType, int>> printedFiles)
		{
			// Builds the report from the embedded template, appends the report itself to
			// printedFiles as one Html page, and prints it.
			OnPropertyChanged("NotifyPrint");
			var doc_name   = "assets/print.html";
			var ret = ERetcode.rc_UndefinedError;
			var html_expander = new ReportPageHTML_MacrosExpander();
			try
			{
				var tmpl = Func.GetResourceDataAsString(doc_name);
				if (tmpl.IsNullOrEmpty())
				{
					log.Error("Данные не получены из внутреннего ресурса " + doc_name + Environment.NewLine);
					return ERetcode.rc_BadData;
				}
				html_expander.GlobalText = string.Format(Utils.Localization.T._("Pr_all_documents_printed", "[all done]"), "Srv", 7, 0, GlobalCounterOk, "");
				html_expander.PrintedDocumentsList = "";

				// The report's own entry is counted in the summary below, so any finished run with
				// at least one file gives a total above 1.
				var reportHtmlPath = LongPath.Combine(printProcessor.TempFolderPath, "print.html");
				printedFiles.Add(new Tuple<string, FileType, int>(reportHtmlPath, FileType.Html, 1));


				// Keyed by file type; Item1 counts files and Item2 sums pages. For example, two
				// PDFs of 3 and 5 pages end as (2, 8).
				var dict = new Dictionary<FileType, Tuple<int, int>>();
				foreach (Tuple<string, FileType, int> fi in printedFiles)
				{
					var cntr = 1;
					var pgcntr = fi.Item3;
					if (dict.ContainsKey(fi.Item2))
					{
						cntr += dict[fi.Item2].Item1;
						pgcntr += dict[fi.Item2].Item2;
					}
					dict[fi.Item2] = new Tuple<int, int>(cntr, pgcntr);
				}
                int total_files = 0, total_pgs = 0;

				var idx = 0;
			    foreach (var KV in dict)
			    {
					// Only the first 19 types get a row and the 20th adds an ellipsis row, but the
					// totals below still include every type.
					if (idx < 19) // top N
					{
						var descr = printProcessor.fileInfo.GetFileDescrByType(KV.Key);
						html_expander.PrintedDocumentsList += $@"                                        <tr><td>{descr?.name ?? "[????]"} ({KV.Value.Item1})</td><td></td><td>{FormatPages(KV.Value.Item2)}</td></tr>{"\r\n"}";
					}
					else if (idx == 19) // one more time...
					{
						html_expander.PrintedDocumentsList += @"                                        <tr><td><i>...</i></td><td></td><td></td></tr>";
					}
					total_files += KV.Value.Item1;
					total_pgs   += KV.Value.Item2;
					++idx;
			    }

                if (total_files > 1)
                {
                    html_expander.PrintedDocumentsList += @"                                        <tr height=""4""><td></td><td></td><td></td></tr>";
                    html_expander.PrintedDocumentsList += "                                        <tr><td>" + Utils.Localization.T._("Pr_total", "[total printed]") + $@"</td><td>{total_files}</td><td>{FormatPages(total_pgs)}</td></tr>{"\r\n"}";
                }

                // doc_name is reused here to hold the expanded HTML text.
                doc_name = html_expander.Expand(tmpl);
				if (doc_name.IsNullOrEmpty())
				{
					return ERetcode.rc_BadData;
				}
				LongFile.WriteAllText(reportHtmlPath, doc_name, Encoding.UTF8);
				// The current print range setting is kept in fi0 so it can be restored after the
				// report has been printed.
				var fi0 = printProcessor.PreparePrintRangeSetting_auto();
				var pfp = new PrintFileParam()
				{
					additionalIni = new IniFile(),
				};
				pfp.additionalIni.SetBool("report", "first_lauch", true);
				ret = printProcessor.PrintFile(reportHtmlPath, null, pfp); // note: used printer not from the fileInfo but from last used one
				printProcessor.RestorePrintRangeSetting(fi0);
            }
            catch(Exception e)
			{
				log.Error(e + Environment.NewLine);
			}
			// On reaching this point with a failed result, including after an exception where ret
			// keeps rc_UndefinedError, the report entry appended earlier is taken out again.
			if (ret != ERetcode.rc_Ok)
				printedFiles.RemoveAt(printedFiles.Count - 1);
			return ret;
		}


		/// <summary>
		/// Fills the localized page-count pattern with the number of pages.
		/// </summary>
		string FormatPages(int pages)
		{
			return string.Format(Utils.Localization.T._("{0} page(s)"), pages);
		}

		/// <summary>
		/// Takes settings edited as INI text (settings dialog) into the window and the engine.
		/// </summary>
		internal void SetNewConfig(string ini)
		{
			LoadSettings(ini);
		}

		/// <summary>
		/// Shows what new settings change: the open-file filter is built again, the printer list
		/// follows the configured printer and the list and bound texts are redrawn.
		/// </summary>
		internal void FinalizeIni()
		{
			openFileFilter = null;
			LoadPrinterList(printProcessor.settings.PrinterName);
			FileList.Items.Refresh();
			NotifyAllPropertiesChanged();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void LoadSettings1()
		{
			// This first read acts as the probe: if the stored settings cannot be read,
			// RebuildAppDataFolder shows the error and ends the process.
			try
			{ GlobalCounterOk = Properties.Settings.Default.GlobalCounterOk; }
			catch (Exception oe) { RebuildAppDataFolder(oe.Message); return; }

			
			AddDocuments_Folder    = Properties.Settings.Default.AddDocuments_Folder;
			AddFolders_Folder      = Properties.Settings.Default.AddFolders_Folder;
			LoadFileList_Folder    = Properties.Settings.Default.LoadFileList_Folder;
			SaveFileList_Folder    = Properties.Settings.Default.SaveFileList_Folder;
			CustomFileTypesFilter  = Properties.Settings.Default.CustomFileTypesFilter;

			// The current column order is kept as the fallback, used when the stored order throws
			// or lacks any of the three SECTION markers.
			ConsoleColumnsSetting = ColumnsOrder;
			try {
				ColumnsOrder = Properties.Settings.Default.ColumnsOrder;
				if ( ! ColumnsOrder.Contains("SECTION1") || ! ColumnsOrder.Contains("SECTION2") || ! ColumnsOrder.Contains("SECTION3") )
					ColumnsOrder = ConsoleColumnsSetting;
			} catch {
				ColumnsOrder = ConsoleColumnsSetting;
			}

			this.Width  = Properties.Settings.Default.WindowWidth;
			this.Height = Properties.Settings.Default.WindowHeight;

			// Centers the window on the primary screen.
			this.Left = (System.Windows.SystemParameters.FullPrimaryScreenWidth - this.ActualWidth)/2;
			this.Top  = (System.Windows.SystemParameters.FullPrimaryScreenHeight - this.ActualHeight)/2;


			NotifyAllPropertiesChanged();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void LoadSettings2()
		{
			// Reloads the list saved by SaveSettings, but only when remembering is on and the file
			// exists.
			if (rememberFileList)
			{
                var path = settings.FolderPath + "\\" + last_session_list_name;
				if(Func.FileExists(path))
					AddListFiles(path);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SaveSettings()
		{
			Properties.Settings.Default.GlobalCounterOk = GlobalCounterOk;
			Properties.Settings.Default.AddDocuments_Folder    = AddDocuments_Folder;
			Properties.Settings.Default.AddFolders_Folder      = AddFolders_Folder;
			Properties.Settings.Default.LoadFileList_Folder    = LoadFileList_Folder;
			Properties.Settings.Default.SaveFileList_Folder    = SaveFileList_Folder;
			Properties.Settings.Default.CustomFileTypesFilter  = CustomFileTypesFilter;
			Properties.Settings.Default.ColumnsOrder           = ColumnsOrder;
			Properties.Settings.Default.WindowWidth            = this.Width;
			Properties.Settings.Default.WindowHeight           = this.Height;
			Properties.Settings.Default.Save();

			// A non-empty list is written, while an empty one deletes the file, so the next start
			// does not reload an old list.
			if (rememberFileList)
			{
				var path = settings.FolderPath + "\\" + last_session_list_name;
				if (files.Count > 0)
				{
					SerializeFilelist(path);
				}
				else
				{
					Func.DeleteFile(path);
				}
			}
			// The engine settings are saved last, after the user settings and the list file.
			settings.Save();
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		void RebuildAppDataFolder(string readSettingsError)
		{
			try
			{
				// Collects the folders whose names start with Themes under
				// LocalApplicationData\Microsoft\Windows and tries to delete each one, recording
				// those that fail.
				var dirl = Directory.GetDirectories(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Microsoft\\Windows", "Themes*");
                var newErrors = new List<string>();
                foreach (var dir in dirl)
                    if ( ! Func.DeleteFolder(dir))
                        newErrors.Add(dir);
                
				// The message gets a success note only if every folder was deleted; otherwise it
				// lists each folder that remains.
				if (newErrors.Count == 0)
					readSettingsError += Utils.Localization.T._("Notification_DamnPeFoldersSucceed");
				else
				{
                    readSettingsError += Utils.Localization.T._("Notification_SomePeFoldersNotDeleted") + Environment.NewLine + Environment.NewLine;

					foreach (var newErr in newErrors)
                        readSettingsError += Environment.NewLine + newErr;

                    readSettingsError += Environment.NewLine + Environment.NewLine + Utils.Localization.T._("Notification_DamnPeFoldersFailed");
				}
                return;
            }
            catch {
                return;
            }
            finally
            {
                // The finally block runs on success and on exception alike, so the message is
                // always shown and the process always ends here.
                StyledMessageBox.Show(readSettingsError, Utils.Localization.T._("Notification_AppFatalError"), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
                System.Diagnostics.Process.GetCurrentProcess().Kill();
            }
		}



		[MethodImpl(MethodImplOptions.NoInlining)]
		void HandleHeaderSortButton(object sender, RoutedEventArgs e)
		{
			var head = e.OriginalSource as GridViewColumnHeader;
			// Padding headers and headers tagged empty or LOCK do not sort.
			if (head == null || head.Role == GridViewColumnHeaderRole.Padding)
				return;
			string type = head.Tag as string;
			if (type.IsNullOrEmpty() || type == "LOCK")
				return;
			// An ascending result shows a down arrow. PROCNAME has its own pair of templates.
			if (ApplySort(FileList.Items, type) == ListSortDirection.Ascending)
				head.Column.HeaderTemplate = FileList.Resources[(type == "PROCNAME") ? "DataTemplateHeaderPerformerArrowDown" : "DataTemplateHeaderArrowDown"] as DataTemplate;
			else
                head.Column.HeaderTemplate = FileList.Resources[(type == "PROCNAME") ? "DataTemplateHeaderPerformerArrowUp"   : "DataTemplateHeaderArrowUp"  ] as DataTemplate;
			// Only one header shows an arrow: the previous one goes back to the plain template.
			if(lastSortHeader != null && lastSortHeader != head)
				lastSortHeader.Column.HeaderTemplate = this.Resources["DataTemplateHeader"] as DataTemplate;
			lastSortHeader = head;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		ListSortDirection ApplySort(ICollectionView view, string type)
		{
			// Starting from Descending makes the first click on a column sort ascending after the
			// flip below.
			ListSortDirection dir = ListSortDirection.Descending; //изначальное направление
			
			if (view.SortDescriptions.Count > 0)
			{
				var sd = view.SortDescriptions[0];
				if (sd.PropertyName == type)
					dir = sd.Direction;
				view.SortDescriptions.Clear();
			}

			var lcv = (ListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(FileList.ItemsSource);
			// A custom comparer's direction overrides the one above. On the first click it gives
			// Ascending; on the next the comparer holds Ascending, so the flip gives Descending.
			if (lcv != null && lcv.CustomSort != null)
				dir = (lcv.CustomSort as ColumnComparer).direction;
			dir = (dir == ListSortDirection.Descending) ? ListSortDirection.Ascending : ListSortDirection.Descending;

			// The listed columns sort through ColumnComparer on the default view. Any other tag falls back
			// to a SortDescription on the property of that name.
			switch (type)
			{
			case "TYPE":
			case "ID":
			case "FILENAME":
			case "PROCNAME":
			case "PRINTER":
			case "WHOADD":
			case "ADDTIME":
			case "WHOTAKE":
			case "PSTA":
			case "PATH":
			case "COMMENT":
			case "DELAY":
			case "ERROR":
			case "DESCR":
			case "PAGES":
			case "RESULT":
			// the list's own headers (tags of MainWindow.xaml) that the comparer orders
			case "SECTION1": case "SECTION2": case "Date": case "Size": case "Pages": case "MailDeliveryTime": case "Copies":
			case "PageRange": case "PaperSource": case "PaperSize": case "Duplex": case "Orientation": case "Color": case "CustomText":
				// Setting CustomSort replaces the previous comparer, so only one column orders the
				// view at a time.
				if (lcv != null)
					lcv.CustomSort = new ColumnComparer(type, dir);
				break;
			default:
				view.SortDescriptions.Add(new SortDescription(type, dir));
				break;
			}
			return dir;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		bool IsThisColumnHeader(string type = null)
		{
			// With no type given, this tells whether any header sort is active; with a type,
			// whether the sorted header carries that tag.
			if (lastSortHeader == null)
				return false;
			if (type != null)
			{
				string tag; if ((tag = lastSortHeader.Tag as string) != null) 
					return  type == tag; else return false;
			}
			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void ApplySortList()
		{
			if (lastSortHeader == null)
				return;
			// The new collection keeps the path comparer and the UniqueContent setting of files.
			var reSorted = new ObservableUniqueCollection<FileEntry>(new FEcmprByPath()){ UniqueContent = files.UniqueContent };
			// Items are read in the order shown on screen, which must happen before files is
			// cleared below.
			foreach (var item in FileList.Items)
				reSorted.Add(item as FileEntry);
			FileList.DataContext = null;
			// The sort descriptions and comparer are removed next, so the copied order becomes the
			// real order of files and the view shows it unsorted.
			files.Clear();
			FileList.Items.SortDescriptions.Clear();
			var lcv = (ListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(FileList.ItemsSource);
			if (lcv != null && lcv.CustomSort != null)
				lcv.CustomSort = null;
			lastSortHeader.Column.HeaderTemplate = this.Resources["DataTemplateHeader"] as DataTemplate;
			files = reSorted;
			FileList.DataContext = files;
			lastSortHeader = null;
		}

	}
}
