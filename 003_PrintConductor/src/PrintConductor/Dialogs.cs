/*
 * Two WPF dialogs that work from the main window's print engine. The first edits one FileEntry's
 * print options in a property grid. On load it fills the grid from the item's own values and keeps
 * a second list, built from the engine's settings, for the Reset button. OK reads the grid back as
 * an IniFile and writes each value onto the item. The second dialog shows the selected printer's
 * duplex support, trays and paper sizes, gathered on a background worker and posted back to the UI
 * thread.
 */
using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using System.ComponentModel;

using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor
{
	/* ------------------------------------------------------ */
	public partial class ItemSeparateSettings_Dialog : Window
	{
		/// <summary>
		/// Assigned in Window_Loaded and handed to the grid by the Reset button; if loading throws
		/// before this assignment, it is still null when Reset runs.
		/// </summary>
		PropertyItemList defaults;
		private FileEntry item;
		private MainWindow window;

		/* ---------------------------------------- */
		public ItemSeparateSettings_Dialog(FileEntry item)
		{
			// The as cast gives null if the main window is not a MainWindow, and later calls
			// through window would then throw.
			window = Application.Current.MainWindow as MainWindow;
			this.item = item;
			this.Title = item.Name;
			(Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
			// The window style is applied before InitializeComponent builds the XAML content.
			InitializeComponent();
		}

		/* ------------------------------ */
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Any exception while filling the grid is swallowed, so the dialog opens with whatever
			// rows were added before the failure.
			try
			{
				Pg_pg.ShowSearchPanel = false;
				// The trays and paper sizes of the printer the engine prints to.
				window.app.printerInfo.Refresh(window.printProcessor.settings.PrinterName);
				// The -3 passed here and the -2 and -1 given to the list boxes are handed to
				// ToTupleList and AddListBox as they stand.
				List<Tuple<string, int>> traysList = Tp_DataStructExtender.ToTupleList(window.app.printerInfo.GetTrayListWithNames(), -3);
				// Paper sizes get null where trays get -3, so the two lists are built with
				// different extra arguments.
				List<Tuple<string, int>> paperSizesList = Tp_DataStructExtender.ToTupleList(window.app.printerInfo.GetPaperListWithNames(), null);
				// defaults holds the application-wide print settings, while itemValues holds this item's own
				// values; the Reset button reloads defaults into the grid.
				defaults = new PropertyItemList();
				string cat = "Weźźź";
				defaults.AddLongUpDown(cat, "Weźźź4", "Weźźź2", T._("Weźźź2", ""), window.printProcessor.settings.copyCount, null, 1L, int.MaxValue, 1L);
				defaults.AddListBox(cat, "Weźźź4", "Weźźź5", T._("Weźźź6", ""), (int)window.printProcessor.settings.duplexMode, -1, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
				defaults.AddListBox(cat, "Weźźź4", "Weźźź7", T._("Weźźź8", ""), (int)window.printProcessor.settings.pageOrientation, 3, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
				defaults.AddPageRangePicker(cat, "Weźźź4", "Weźźź9", T._("lael", ""), window.printProcessor.pageRange);
				defaults.AddListBox(cat, "Weźźź4", "Weźźź3", T._("try_module", ""), (int)window.printProcessor.settings.firstPageSourceTrayId, -2, traysList);
				defaults.AddListBox(cat, "Weźźź4", "ljjjjj98", T._("source description", ""), (int)window.printProcessor.settings.paperSizeId, -1, paperSizesList);
				defaults.AddListBox(cat, "Weźźź4", "Weźźź1", T._("Weźźź10", ""), (int)window.printProcessor.settings.colorMode, -1, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
				defaults.AddString(cat, "Weźźź4", "Ñzz6", T._("Ñzz7", ""), "");

				// Both lists use the same sections, keys and choice lists, so loading either one
				// into the grid fills the same rows.
				PropertyItemList itemValues = new PropertyItemList();
				itemValues.AddLongUpDown(cat, "Weźźź4", "Weźźź2", T._("Weźźź2", ""), item.ItemCopies, null, 1L, int.MaxValue, 1L);
				itemValues.AddListBox(cat, "Weźźź4", "Weźźź5", T._("Weźźź6", ""), (int)item.ItemDuplexMode, -1, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
				itemValues.AddListBox(cat, "Weźźź4", "Weźźź7", T._("Weźźź8", ""), (int)item.ItemOrientation, 3, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
				itemValues.AddPageRangePicker(cat, "Weźźź4", "Weźźź9", T._("lael", ""), item.ItemPageRange);
				itemValues.AddListBox(cat, "Weźźź4", "Weźźź3", T._("try_module", ""), (int)item.ItemSourceTrayId, -2, traysList);
				itemValues.AddListBox(cat, "Weźźź4", "ljjjjj98", T._("source description", ""), (int)item.ItemPaperSizeId, -1, paperSizesList);
				itemValues.AddListBox(cat, "Weźźź4", "Weźźź1", T._("Weźźź10", ""), (int)item.ItemColorMode, -1, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
				itemValues.AddString(cat, "Weźźź4", "Ñzz6", T._("Ñzz7", ""), item.ItemCustomText);
				// Only the item's values are shown on open; defaults is not loaded until Reset is
				// confirmed.
				Pg_pg.FromList(itemValues);
			}
			catch {}
		}

		/* ---------------------------------------- */
		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				// The grid is read back as an IniFile keyed by the same section and key names used
				// when it was filled; a null result leaves the item unchanged.
				IniFile ini = Pg_pg.ToIni();
				if (ini != null)
				{
					// A key missing from the ini falls back to the engine's current setting, so
					// the item takes the global value rather than zero.
					item.ItemCopies = ini.GetInt("Weźźź4", "Weźźź2", window.printProcessor.settings.copyCount);
					item.ItemDuplexMode = (DuplexMode)ini.GetInt("Weźźź4", "Weźźź5", (int)window.printProcessor.settings.duplexMode);
					item.ItemOrientation = (PageOrientation)ini.GetInt("Weźźź4", "Weźźź7", (int)window.printProcessor.settings.pageOrientation);
					item.ItemPageRange = ini.GetString("Weźźź4", "Weźźź9", window.printProcessor.pageRange);
					item.ItemSourceTrayId = (SourceTrayId)ini.GetInt("Weźźź4", "Weźźź3", (int)window.printProcessor.settings.firstPageSourceTrayId);
					// Unlike the other fields, paper size falls back to a fixed -2 rather than the
					// engine's paperSizeId.
					item.ItemPaperSizeId = (PaperSizeId)ini.GetInt("Weźźź4", "ljjjjj98", -2);
					item.ItemColorMode = (PrinterColorMode)ini.GetInt("Weźźź4", "Weźźź1", (int)window.printProcessor.settings.colorMode);
					item.ItemCustomText = ini.GetString("Weźźź4", "Ñzz6", "");
				}
			}
			catch {}
			// Reached even when reading the grid threw, so the caller sees a true DialogResult
			// whether or not the item was updated.
			DialogResult = true;
			Close();
		}
		
		/* ---------------------------------------- */
		private void Cancel_btn_Click(object sender, RoutedEventArgs e)
		{
			// DialogResult stays unset, so ShowDialog returns false and the item keeps its values.
			Close();
		}

		/* ---------------------------------------- */
		private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
		{
			// Only a Yes answer reloads the grid; the item itself changes only when OK is pressed
			// afterwards.
			if (MessageBoxResult.Yes == MessageBox.Show(this, T._("This will clean the current changes made on the item settings.", ""), "Item Settings: Reset to default?", MessageBoxButton.YesNo, MessageBoxImage.Warning))
			{
				Pg_pg.FromList(defaults);
			}
		}
	}

	/* ------------------------------------------------------ */
	public partial class PrinterInfoDialog : Window
	{
		private MainWindow window;
		private string printerName;
		/// <summary>
		/// Filled on the worker thread and read on the UI thread only after BeginInvoke runs.
		/// </summary>
		private string text;
		/// <summary>
		/// Each instance of this dialog has its own worker, so a previous dialog's work that is
		/// still running does not block a new one.
		/// </summary>
		private AbortableBackgroundWorker worker = new AbortableBackgroundWorker();
		
		/* ---------------------------------------- */
		public PrinterInfoDialog()
		{
			(Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
			InitializeComponent();
			window = Application.Current.MainWindow as MainWindow;
		}
		
		/* ---------------------------------------- */
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// The printer name is taken from the combo box on the UI thread before the worker
			// starts, because the worker cannot read controls.
			printerName = window.SelectPrinter_cbx.Text;
			Text_txt.Text = printerName + "\n\nPlease wait...";
			worker.DoWork += DoWork;
			worker.RunWorkerAsync();
		}
		
		/* ---------------------------------------- */
		private void DoWork(object sender, DoWorkEventArgs e)
		{
			// Unhooking first keeps the worker from running this handler again if it is started
			// once more.
			worker.DoWork -= DoWork;
			try
			{
				// PrinterSettings is queried for the named printer; CanDuplex, PaperSources and
				// PaperSizes are read from it.
				PrinterSettings ps = new PrinterSettings(){PrinterName = printerName};
				text = String.Format(T._("Duplex: {0}"), (ps.CanDuplex ? "Supported" : "Not supported"));
				if (ps.PaperSources.Count == 0)
				{
					text += T._("Input Tray(s): none found");
				}
				else
				{
					text += T._("Input Tray(s) available:");
					// RawKind is the driver's numeric id for the tray, shown beside its name.
					foreach (PaperSource src in ps.PaperSources) {text += String.Format("\n  - {0} (Id {1})", src.SourceName, src.RawKind);}
				}
				if (ps.PaperSizes.Count == 0)
				{
					text += T._("Media Size(s): none found");
				}
				else
				{
					text += T._("Media Size(s) available:");
					foreach (PaperSize ppr in ps.PaperSizes) {text += String.Format("\n  - {0} (Id {1})", ppr.PaperName, ppr.RawKind);}
				}
			}
			catch (System.Exception ex)
			{
				// The exception text is added after whatever was gathered so far, so partial
				// results still appear.
				text += ex;
			}
			// UI controls may only be touched on the dispatcher thread; ContextIdle runs this once
			// higher-priority work is done.
			this.Dispatcher.BeginInvoke(new Action(delegate()
			{
				try
				{
					Text_txt.Text += text;
				}
				finally
				{
					// In finally, so the busy indicator is hidden even if appending the text
					// throws.
					BusyIndicator_prg.Visibility = System.Windows.Visibility.Hidden;
				}
			}), System.Windows.Threading.DispatcherPriority.ContextIdle);
		}
	}
}
