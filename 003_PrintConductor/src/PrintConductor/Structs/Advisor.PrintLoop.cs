/*
 * Runs the print loop over the file list and the two steps around it: a check before each file is
 * printed, and a printer properties dialog whose result can be stored and made the printer's
 * default. PrintFiles walks the list, handles pause requests, prints optional folder cover pages,
 * awaits DisableStrategy for each file and counts its successes and failures. StartStrategy deals
 * with a missing source file and then awaits the start-of-print hook. SetupStatus(printer, idx)
 * records the printer's settings from before the dialog so they can be restored on exit.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Classes;
using PrintConductor.Common;

namespace PrintConductor.Structs
{
	public partial class Advisor: Window, INotifyPropertyChanged
	{
		#region Print, Browse, Stop

		#region async..
		private async Task PrintFiles(int pass)
		{
			VisitorWrapper? curItem = null;
			// When m_RulesStatus is set, only the selected rows are printed. Otherwise every row
			// is printed.
			var files = m_RulesStatus ? (IList)FileList_view.SelectedItems : FileList_view.Items;
			foreach (var i in files)
			{
				m_Policy.ProgressValue += m_ContainerStatus;
				var item = i as VisitorWrapper;
				if(item != null)
				{
					if(item.m_WrapperStrategy == VisitorWrapper.Status.Completed)
						continue;

					FileList_view.ScrollIntoView(item);

					// A pause shows -3 in the status bar while the dialog is open, then restores
					// the old counter. The paused item is marked Completed in both cases, so a
					// later pass skips it. Answering No aborts the whole run.
					if(item.CancelSingleton())
					{
						int oldState = _Setter;
						_Setter = -3;
						OnPropertyChanged("SBInfo_Status");
						//Ask for user confirmation...
						var res = RichMsgBox.Show("Printing paused."._(), "Continue printing"._(), "Information"._(),
							RichMsgBox.ButtonKind.YesNo, System.Windows.MessageBoxImage.Information, null, RichMsgBox.Flags.None);
						_Setter = oldState;

						item.m_WrapperStrategy = VisitorWrapper.Status.Completed;
						if(res != RichMsgBox.Result.Yes)
						{
							SetupStatus(FilterStrategySerializer.Aborted);
							return;
						}
						continue;
					}
					SetupStatus(FilterStrategySerializer.File);
					Func.DoEvents();

					// A cover page is printed for the first item and again whenever the folder
					// path changes, compared case-insensitively. A path like C:\A followed by c:\a
					// counts as the same folder.
					if(m_Event.PrintFolderCoverPage &&  //Printing a Cover page for folder required ?
						(curItem == null || !item.Path.Equals(curItem.Path, StringComparison.InvariantCultureIgnoreCase))) //...and this is a 1st cycle OR Folder has changed
						CompareMapping(item.PrintSingleton() ? item.ConcatReg() : LongPath.Combine(item.Path, "Empty folder"), processStatus, stateStatus, _MapperStatus);

					if(!item.CreateSingleton())
					{
						RC result = await DisableStrategy(item, processStatus, _MapperStatus, m_ParamsStatus, _AnnotationStatus, _IndexerStatus, stateStatus, pass);
						if(result != RC.OK)
							m_ConnectionStatus++;
						else
							printerStatus++;
					}

					// A run marked as completed with errors or aborted stops the loop before
					// _Setter is incremented.
					if(ConcatStatus() == FilterStrategySerializer.CompleteWithErrors)
						break;
					if(ConcatStatus() == FilterStrategySerializer.Aborted)
						break;

					curItem = item;
				}
				// Only entries that reach the end of the body advance the counter. Entries skipped
				// by continue do not.
				++_Setter;
			}
		}

		/// <summary>
		/// Being async void, this lets a caller start MoveStrategy(true) without awaiting it.
		/// </summary>
		private async void CallStatus()
		{
			await MoveStrategy(true);
		}

		private async void SetupStatus(Tuple<string, object> printer, int idx)
		{
			// The current settings are read before the dialog opens, so the original device mode
			// is the one that can be kept.
			var defaultPrinterSettings = PrinterWrapper.GetDevmode(printer.Item1);

			// Stored settings are used only when saving is enabled. Otherwise the basic dialog
			// starts from the driver's own settings.
			var settings = ((Tp_PrinterLoadBalancing)_Specification).savePrinterSettings ? printer.Item2 as byte[] : null;
			bool cancelled; string err; byte[] newSettings;
			bool res = settings != null ? PrinterWrapper.AdvancedPrinterPropertiesDialog(this.GetWindowHandle(), printer.Item1, settings, out cancelled, out err, out newSettings) :
					PrinterWrapper.PrinterPropertiesDialog(this.GetWindowHandle(), printer.Item1, out cancelled, out err, out newSettings);
			if(cancelled)
			{
				m_Utils.Error($"PLB.Call ShowPrinterProperties dialog failed. {err}\n");
				return;
			}

			if(res)
			{
				m_Utils.AwakeInstance("\"PLB.Printer properties\" button clicked. dialog OK", true);
				// The first captured value for a printer is kept, so editing it again does not
				// overwrite the original to restore.
				if(m_Event.RestorePrinterPropertiesOnExit && !m_Page.ContainsKey(printer.Item1))
					m_Page[printer.Item1] = defaultPrinterSettings;
				if(!newSettings.IsNullOrEmpty())
				{
					if(((Tp_PrinterLoadBalancing)_Specification).savePrinterSettings)
					{
						_Token.selected[idx] = new Tuple<string, object>(printer.Item1, newSettings);
						ManageWrapper();
					}

					// This runs on the thread pool so the window stays responsive while the driver
					// applies the settings.
					if(await Task.Run(() => PrinterWrapper.PrinterSettingsAsDefault(printer.Item1, newSettings, out err, out PrinterWrapper.Win32Api.PRINTER_INFO_9 customProperties)))
					{
						var redirectionStatus = ((Utils.XmlLogger)m_Utils).RedirectOutputTo(((Utils.XmlLogger)m_Utils).NewRec_Info($"Printer \"{printer.Item1}\": the default settings are set successfully"));
						if(!err.IsNullOrEmpty())
							m_Utils.Warning($"PLB.Some problems have been discovered:\n{err}");

						((Utils.XmlLogger)m_Utils).RestoreOutput(redirectionStatus, null);
					}
					else
						m_Utils.Error($"PLB.Printer \"{printer.Item1}\": set PrinterSettingsAsDefault() failed\n{err}");
				}
			}
		}
		#endregion async..

		#region async...

		async Task<bool> StartStrategy(VisitorWrapper item)
		{
			// The check runs only outside template mode and for files that are not inside an
			// archive.
			if(!_Template && item.Archive.IsNullOrEmpty() && !FSExtensions.FileExists(item.ConcatReg()))
			{
				var fnf = new GetterMethodClass{Owner = this};
				fnf.MapMethod(item.ConcatReg());
				fnf.VerifyMethod();
				switch(fnf.CallMethod())
				{
					case GetterMethodClass.SqlDbType.Close:
						SetupStatus(FilterStrategySerializer.Aborted);
						item.m_RepositoryWrapper = RC.Aborted;
						return false;

					case GetterMethodClass.SqlDbType.Edit:
						// Edit replaces the item's path with the location the user chose, and the
						// file is then handed to the hook below.
						item.TestSingleton(fnf.MoveMethod());
						break;

					case GetterMethodClass.SqlDbType.Skip:
					default:
						m_Utils.Error($"File \"{item.ConcatReg()}\" not found");
						item.m_RepositoryWrapper = RC.FileNotFound;
						return false;
				}
			}

			var onprint = await SetMapping("PC.OnStartPrintFile.Async", item);
			// Printing goes ahead only if the hook ran and returned RC.OK.
			return onprint._MapperImporter && onprint.m_ParamsImporter == RC.OK ? true : false;
		}

		#endregion async...

		#endregion Print, Browse, Stop
	}
}
