/*
 * Connects the shared print engine to the main window and turns its results into visible progress.
 * Setup saves the main window, and later overrides use it. Cancellation also asks the window.
 * OnCallback reads INI-formatted progress text and updates the window's progress bar and label.
 * Before printing, PrintFile can restore the saved printer Devmode as the default. After a print
 * or query call on the UI thread, the window indicator is switched off again through
 * LoginContainer(false). Setup must run before any override that touches mainWindow.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Interop;
using Utils;
using Utils.Controls;
using PrintConductor.Visitors;
using System.Windows;
using PrintConductor.Messages;
using TaskProcessor.Communicator;
using TaskProcessor.Communicator;
using System.Windows.Threading;
namespace PrintConductor.Common
{
	public class ErrorComparator : Printer
	{
		public bool m_ItemComparator;

		/// <summary>
		/// Holds the application main window cast to TaskMessage, or null if the main window is
		/// another type. It is assigned only in Setup.
		/// </summary>
		private TaskMessage mainWindow;

		/// <summary>
		/// While true, OnCallback ignores every progress callback.
		/// </summary>
		internal bool paramComparator;

		/// <summary>
		/// Asks PrintFile to restore the saved Devmode as the printer default. It is cleared only
		/// after a successful restore.
		/// </summary>
		internal bool _MessageComparator;

		/// <summary>
		/// Skips the Devmode restore for one PrintFile call. PrintFile resets it after the base
		/// print returns.
		/// </summary>
		internal bool m_RepositoryComparator;

		public override bool Setup(string spec, XmlLogger col, out string consumer, bool iscol2)
		{
			// This is captured before base.Setup runs, so it is set even when setup fails.
			mainWindow = (Application.Current.MainWindow as TaskMessage);

			if (!base.Setup(spec, col, out consumer, iscol2))
			{
				// Logs the base failure text, or a fixed fallback when consumer is null or empty.
				col.Error(consumer.IsNullOrEmpty() ? "TaskProc init failed" : consumer);
				return false;
			}

			return true;
		}

		protected override bool IsCancelling()
		{
			// Cancels on either the base flag or the window's own request.
			return base.Cancel || mainWindow.CalcContainer();
		}

		protected override void OnWaitForTL()
		{
			// Pumps pending UI messages so the window stays responsive while the engine waits.
			Func.DoEvents();
		}

		protected override void OnAbnormalExit(RC rc, string details)
		{
			// One specific return code shows the contact-support text. Every other code shows the
			// reinstall text and also hands the details to the window.
			if ((int)rc == 0x43434C46)
				RichMsgBox.Show("Error (TaskLauncher failed).\nPlease, contact support for instructions\n\n" + details, Utils.Localization.T._("Alert"), default(RichMsgBox.ButtonKind), MessageBoxImage.Hand);
			else
			{
				RichMsgBox.Show("Severe error (TaskLauncher failed).\nPlease, reinstall Print Conductor\n\n" + details, Utils.Localization.T._("Alert"), default(RichMsgBox.ButtonKind), MessageBoxImage.Hand);
				mainWindow.WriteContainer(details);
			}
		}

		public override RC PrintFile(FileSource first, PrintFileParam b = null)
		{
			if (mainWindow.m_Facade._StatusComparator.enabled)
			{
				mainWindow.ConnectContainer();
			}

			// On restore failure this returns a distinct code without printing. _MessageComparator
			// stays true, so the next call tries the restore again.
			if (_MessageComparator && !m_RepositoryComparator)
			{
				log.Info("Try to restore default Devmode");
				if (!PrinterWrapper.SetSettingsAsDefault(ps.PrinterName, ps.Devmode, out string colAsc))
				{
					log.Error("Restore Devmode failed: \"" + colAsc + "\"");
					return (RC)0x53505346;
				}
				_MessageComparator = false;
			}

			RC rc = base.PrintFile(first, b);

			m_RepositoryComparator = false;

			// Window controls may only be touched from the dispatcher thread, so the reset is
			// skipped on other threads.
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}

			return rc;
		}


		protected override void OnCallback(string callback)
		{
			// The callback changes controls, so it is ignored off the UI thread or while
			// paramComparator is set.
			if (paramComparator || !Application.Current.Dispatcher.CheckAccess())
			{
				return;
			}

			IniFile iniFile = new IniFile();

			// Text that does not parse as INI is ignored.
			if (!iniFile.LoadFromString(callback))
			{
				return;
			}

			// BeginDoc is tested first, so a callback with both entries counts as a document
			// start.
			if (iniFile.EntryExists("Callback", "BeginDoc"))
			{
				mainWindow.LoginContainer(turn_off: true);
				return;
			}

			if (iniFile.EntryExists("Callback", "EndDoc"))
			{
				mainWindow.LoginContainer(turn_off: false);
				return;
			}

			mainWindow.LoginContainer(turn_off: true);

			// Pos is a fraction of 1. If it is missing, the default of -1 switches the bar to
			// indeterminate with an empty label.
			decimal pos = iniFile.GetFloat("Callback", "Pos", decimal.MinusOne);
			if (pos < 0)
			{
				mainWindow.ItemProgress_prg.IsIndeterminate = true;
				mainWindow.ItemProgress_txt.Text = "";
				return;
			}

			mainWindow.ItemProgress_prg.IsIndeterminate = false;
			// For example, a pos of 0.256 gives a bar value of 25.6.
			mainWindow.ItemProgress_prg.Value = (double)pos * 100;

			int stage = 1 + iniFile.GetInt("Callback", "Grain", 1);
			int stageCount = iniFile.GetInt("Callback", "Grain", 1, 1);

			// This is the part of the percentage after the decimal point. For 0.256, 25.6 % 1 =
			// 0.6, which is at least 0.1, so one decimal is shown. For 0.25 it is 0, so a whole
			// percent is shown.
			decimal fraction = pos * 100 % 1;

			string text = $"Stage {stage} of {stageCount}, " + ((fraction >= 0.1M) ? $"{pos:P1}" : $"{pos:P0}");

			// Pid defaults to -1 when absent. Its ProcId description is appended with a capital
			// first letter.
			ProcId processing = (ProcId)iniFile.GetInt("Callback", "Pid", -1);
			text = text + " " + Func.GetDescription_Ing(processing).CapitalizeFirstLetter() + "...";

			mainWindow.ItemProgress_txt.Text = text;
		}

		/// <summary>
		/// This and the four overrides below return the base result unchanged, and switch the
		/// indicator off when called on the UI thread.
		/// </summary>
		public override RC GetFileMetadata(string var1, in List<string> srcPwd, string dic, out Dictionary<string, string> cfg2, bool cancounter3)
		{
			RC rc = base.GetFileMetadata(var1, in srcPwd, dic, out cfg2, cancounter3);
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}
			return rc;
		}

		public override RC GetAttachments(string first, string map, out List<Utils.Archive.Entry> serv, in List<string> srcPwd)
		{
			RC rc = base.GetAttachments(first, map, out serv, in srcPwd);
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}
			return rc;
		}

		public override RC GetAttachmentCount(string info, string col, out int filter, in List<string> srcPwd)
		{
			RC rc = base.GetAttachmentCount(info, col, out filter, in srcPwd);
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}
			return rc;
		}

		public override RC GetPagesCount(string first, string connection, out int filter, bool ist2, bool isreference3, List<string> info4)
		{
			RC rc = base.GetPagesCount(first, connection, out filter, ist2, isreference3, info4);
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}
			return rc;
		}

		public override RC GetColorBWPagesCount(string var1, string cfg, out int template, out int x2, out int setup3, bool containsord4, List<string> init5)
		{
			RC rc = base.GetColorBWPagesCount(var1, cfg, out template, out x2, out setup3, containsord4, init5);
			if (Application.Current.Dispatcher.CheckAccess())
			{
				mainWindow.LoginContainer(turn_off: false);
			}
			return rc;
		}

		protected override void OnFillLoadingSettings(IniFile item)
		{
			base.OnFillLoadingSettings(item);
			// Passes the application's date culture to the engine. The cast assumes the running
			// Application is RequestModelVisitor.
			item.SetString("LoadingSettings", "MSG.DateCulture", ((RequestModelVisitor)Application.Current).regComparator);
		}

		internal TaskProcessor.Communicator.Tp_PrinterProfile StartProperty()
		{
			// Builds the profile from the current printer settings' name and Devmode.
			return new TaskProcessor.Communicator.Tp_PrinterProfile
			{
				printerName = ps.PrinterName,
				devmode = ps.Devmode
			};
		}
	}
}
