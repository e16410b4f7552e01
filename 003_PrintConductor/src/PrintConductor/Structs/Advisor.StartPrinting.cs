/*
 * Runs a print pass over the window's file list, from the button click to the summary dialogs, and
 * shuts the window down cleanly. The click handler checks for printers and a non-empty list, then
 * MoveStrategy hands off to MapStrategy. MapStrategy checks the start, builds a ManagerStatus
 * context, runs the passes, submits one job, marks failed rows and shows summaries.
 * ConcatStatus/SetupStatus hold the shared run state, which links a second click (Pausing) and
 * Window_Closing (Closing) to the running loop. A paused run parks its result lists and job in
 * m_Identifier, _Callback and _Expression, and the next start resumes them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using PrintConductor.Classes;
using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Entity;
using PrintConductor.Records;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using PrintConductor.Windows;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Native;

namespace PrintConductor.Structs
{
	public partial class Advisor : Window, INotifyPropertyChanged
	{
		/// <summary>
		/// Result of a hook call; the run continues only when _MapperImporter is true and
		/// m_ParamsImporter is zero.
		/// </summary>
		internal struct SchemaItem
		{
			internal bool _MapperImporter;

			internal RC m_ParamsImporter;
		}

		/// <summary>
		/// A call made while already Printing only sets Pausing and returns; the running call sees
		/// Pausing after its end hook and switches to Paused.
		/// </summary>
		private async Task MapStrategy(bool onlySelected)
		{
			ManagerStatus context = new ManagerStatus();
			context._MessageStatus = this;
			context.m_RulesStatus = onlySelected;
			((IXLogger)m_Utils).Trace("->ProcessFiles2()");
			if (ConcatStatus() == FilterStrategySerializer.Printing)
			{
				SetupStatus(FilterStrategySerializer.Pausing);
				return;
			}
			// Each of these three checks aborts the start when it returns true, before any state
			// is touched.
			if (OrderStrategy())
			{
				return;
			}
			if (WriteStrategy())
			{
				return;
			}
			if (ManageStrategy())
			{
				return;
			}
			// Any hook failure or nonzero code stops here, before counters or row states are
			// reset.
			SchemaItem result = await SetMapping("PC.OnStartFileListPrinting.Async", null);
			if (!result._MapperImporter || result.m_ParamsImporter != 0)
			{
				return;
			}
			if (context.m_RulesStatus)
			{
				((IXLogger)m_Utils).Info(string.Format("Start printing {0} selected file(s) of {1}", FileList_view.SelectedItems.Count, FileList_view.Items.Count));
			}
			else
			{
				((IXLogger)m_Utils).Info(string.Format("Start printing {0} file(s)", FileList_view.Items.Count));
			}
			m_Utils.CloneInstance(this);
			_Setter = 0;
			context.printerStatus = 0;
			// DefineWrapper is used for a selection-only run and PushWrapper for the whole list.
			// From Ready the user is asked before AssetWrapper runs again, Paused resumes from
			// PopWrapper's count, and any other state calls AssetWrapper directly.
			if ((context.m_RulesStatus ? DefineWrapper() : PushWrapper()))
			{
				if (ConcatStatus() == FilterStrategySerializer.Ready)
				{
					if (RichMsgBox.Show(T._("Do you want to process already processed files again?"), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, System.Windows.MessageBoxImage.Question) == RichMsgBox.Result.Yes)
					{
						AssetWrapper();
					}
				}
				else if (ConcatStatus() == FilterStrategySerializer.Paused)
				{
					context.printerStatus = PopWrapper();
					_Setter = context.printerStatus;
				}
				else
				{
					AssetWrapper();
				}
			}
			// When accountStrategy is set, the StatusStatusRecord dialog must return true or the
			// run is abandoned.
			if (creator.accountStrategy && !new StatusStatusRecord
			{
				Owner = this
			}.OrderInterpreter(creator.m_PrototypeStrategy))
			{
				return;
			}
			// Each cover-page slot stays null unless its option is on and CallMapping fills it.
			context.m_ParamsStatus = null;
			context._AnnotationStatus = null;
			context._IndexerStatus = null;
			if (m_Event.PrintCoverPage)
			{
				CallMapping(CoverPageType.Default, out context.m_ParamsStatus);
			}
			if (m_Event.PrintEndCoverPage)
			{
				CallMapping(CoverPageType.EndDocument, out context._AnnotationStatus);
			}
			if (m_Event.PrintCoverPageBeforeAttachments)
			{
				CallMapping(CoverPageType.BeforeAttachments, out context._IndexerStatus);
			}
			SetupStatus(FilterStrategySerializer.Printing);
			context.m_ConnectionStatus = 0;
			// Progress step per file: with 4 files in scope it is 1.0 / 4 = 0.25.
			context.m_ContainerStatus = 1.0 / (double)(context.m_RulesStatus ? FileList_view.SelectedItems.Count : FileList_view.Items.Count);
			m_Policy.ProgressValue = 0.0;
			// After a pause these reuse the parked lists, so the totals keep growing across
			// resumes.
			context.processStatus = m_Identifier ?? new List<StatisticPrnItem>();
			context._MapperStatus = _Callback ?? new List<StatisticPrnItem>();
			context.stateStatus = null;
			try
			{
				// When CalculateValue is true, files go into one SinglePrintJob, the parked one if
				// any. The job ini gets flags only for the page macros that VerifyStrategy
				// reports.
				if (m_Iterator.CalculateValue())
				{
					context.stateStatus = _Expression ?? new SinglePrintJob(m_Event, m_Utils);
					if (VerifyStrategy(out var hashSet))
					{
						if (hashSet.Contains("{TotalPages}"))
						{
							context.stateStatus.jobIni.SetBool("Settings", "M_TotalPages", true);
						}
						if (hashSet.Contains("{ConsecutivePageNo}"))
						{
							context.stateStatus.jobIni.SetBool("Settings", "M_ConsecutivePageNo", true);
						}
					}
					context.stateStatus.fullNumberOfFilesInList = m_Event.ps.sendEachCopySeparatelyToThePrinter;
					// A list printed more than once forces fullNumberOfFilesInList on when
					// ForgotStrategy agrees.
					if (m_Event.ps.printListTimes > 1 && ForgotStrategy())
					{
						context.stateStatus.fullNumberOfFilesInList = true;
					}
				}
				_Code = true;
				VisitorWrapper.DisableSingleton();
				DateTime startTime = DateTime.Now;
				// Without a job, each list repetition is its own pass, with AssetWrapper between
				// passes but not after the last: printListTimes 3 runs passes 0, 1 and 2 with two
				// resets.
				if (!m_Iterator.CalculateValue() && m_Event.ps.printListTimes > 1)
				{
					for (int i = 0; i < m_Event.ps.printListTimes; i++)
					{
						await context.DestroyAuthentication(i);
						if (i != m_Event.ps.printListTimes - 1)
						{
							AssetWrapper();
						}
					}
				}
				else
				{
					await context.DestroyAuthentication(0);
				}
				// The collected job is sent only while still Printing; a pause or close request
				// skips submission.
				if (context.stateStatus != null && ConcatStatus() == FilterStrategySerializer.Printing)
				{
					_Setter = -1;
					OnPropertyChanged("SBInfo_Status");
					// The name is saved, expanded when it holds '*', and restored after printing,
					// so the expansion never stays in the settings.
					string printJobName = m_Event.ps.printJobName;
					MacrosWrapper macrosWrapper = null;
					if (Enumerable.Contains(m_Event.ps.printJobName, '*'))
					{
						macrosWrapper = new MacrosWrapper
						{
							srcFilepath = context.stateStatus.jobIni.GetString("F_0", "SrcFilepath", ""),
							AdditionalMacroshandler = context.AddAuthentication
						};
						m_Event.ps.printJobName = macrosWrapper.Expand(m_Event.ps.printJobName);
					}
					List<StatisticPrnItem> list3 = new List<StatisticPrnItem>();
					List<StatisticPrnItem> list4 = new List<StatisticPrnItem>();
					if (((Tp_PrinterLoadBalancing)creator.m_ComparatorStrategy).enabled)
					{
						MoveWrapper();
					}
					((Communicator)m_Event).SetTimeout(((Communicator)m_Event).taskProcessingTimeout, ((Communicator)m_Event).taskListProcessingTimeout);
					// The collage printer is used only when collage is on and documents may share
					// a sheet; otherwise the plain Print path runs.
					RC val = ((!m_Event.ps.pagesCollage.enabled || m_Event.ps.pagesCollage.startNextDocOnNewSheet) ? context.stateStatus.Print(list3, list4, ref _Code) : context.stateStatus.PrintFileListAsCollage(list3, list4, ref _Code));
					((Communicator)m_Event).SetTimeout(((Communicator)m_Event).taskProcessingTimeout, ((Communicator)m_Event).taskProcessingTimeout);
					m_Event.ps.printJobName = printJobName;
					// list4 holds failures whose srcListIdx points into the same view used for the
					// run (Items or SelectedItems); an index outside that view is skipped.
					if (val == 0)
					{
						context.printerStatus = list3.Count;
						context.m_ConnectionStatus += list4.Count;
						IList list5 = ((!context.m_RulesStatus) ? FileList_view.Items : FileList_view.SelectedItems);
						foreach (StatisticPrnItem item in list4)
						{
							if (item.srcListIdx < list5.Count && list5[item.srcListIdx] is VisitorWrapper visitorWrapper)
							{
								visitorWrapper.m_WrapperStrategy = VisitorWrapper.Status.Error;
								visitorWrapper.m_RepositoryWrapper = item.rc;
								visitorWrapper.annotationWrapper = visitorWrapper._IndexerWrapper = 0L;
							}
						}
					}
					else
					{
						// If the whole job fails, every file counts as failed. Rows where
						// RegisterSingleton() returns 0 and that are not already Error get Error
						// with a fixed code.
						context.printerStatus = 0;
						context.m_ConnectionStatus = FileList.Count;
						foreach (object entry in (IEnumerable)((!context.m_RulesStatus) ? FileList_view.Items : FileList_view.SelectedItems))
						{
							VisitorWrapper item2 = entry as VisitorWrapper;
							if (item2 != null && item2.RegisterSingleton() == 0 && item2.m_WrapperStrategy != VisitorWrapper.Status.Error)
							{
								item2.m_WrapperStrategy = VisitorWrapper.Status.Error;
								item2.m_RepositoryWrapper = (RC)1349676613;
								item2.annotationWrapper = item2._IndexerWrapper = 0L;
							}
						}
					}
					context.processStatus.AddRange(list3);
					context._MapperStatus.AddRange(list4);
					FileList_view.Items.Refresh();
					RateWrapper();
				}
				// The end hook runs even when no job was submitted, such as after a pause.
				result = await SetMapping("PC.OnEndFileListPrinting.Async", null);
				if (result._MapperImporter && result.m_ParamsImporter == 0)
				{
					// Closing was set by Window_Closing during printing; the window closes now
					// without summaries.
					if (ConcatStatus() == FilterStrategySerializer.Closing)
					{
						Close();
						return;
					}
					if (ConcatStatus() == FilterStrategySerializer.Printing && context.printerStatus > 0)
					{
						_Setter = -2;
						RateStrategy(context.processStatus);
					}
					// Pausing becomes Paused and any other state becomes Ready; progress is kept
					// only for Paused.
					SetupStatus(ConcatStatus() == FilterStrategySerializer.Pausing ? FilterStrategySerializer.Paused : FilterStrategySerializer.Ready);
					if (ConcatStatus() != FilterStrategySerializer.Paused)
					{
						m_Policy.ProgressValue = 0.0;
					}
					FileList_view.UnselectAll();
					if (ConcatStatus() == FilterStrategySerializer.Paused)
					{
						// Parking the job and clearing stateStatus stops the finally block from
						// cleaning up the job the resume will reuse.
						m_Identifier = context.processStatus;
						_Callback = context._MapperStatus;
						_Expression = context.stateStatus;
						context.stateStatus = null;
						if (creator.m_ObserverStrategy)
						{
							new AlgoWrapper
							{
								Owner = this,
								_SpecificationWrapper = context.processStatus,
								tokenWrapper = context._MapperStatus
							}.ShowDialog();
						}
						return;
					}
					// Any failure shows the ContextStrategy report; otherwise ResolverStrategy
					// shows it with elapsed time if _StructStrategy is set. Only a true result
					// allows VisitWrapper below.
					bool? flag = false;
					if (context.m_ConnectionStatus > 0)
					{
						flag = new ContextStrategy
						{
							Owner = this,
							customerStrategy = context.printerStatus,
							_CodeStrategy = context.m_ConnectionStatus,
							_ThreadStrategy = context.processStatus,
							m_IdentifierStrategy = context._MapperStatus
						}.InvokeInstance();
					}
					else if (creator._StructStrategy)
					{
						flag = new ResolverStrategy
						{
							Owner = this,
							m_RefStrategy = context.printerStatus,
							registryStrategy = DateTime.Now - startTime,
							m_DecoratorStrategy = context.processStatus,
							m_InterceptorStrategy = context._MapperStatus
						}.CreateInstance();
					}
					else
					{
						flag = true;
					}
					if (creator.m_GlobalStrategy)
					{
						context.CountAuthentication();
					}
					IncludeStrategy();
					if (flag == true && creator.m_ServerStrategy)
					{
						VisitWrapper();
					}
					FileList_view.Focus();
					// m_Ref closes the window after a finished, non-paused run.
					if (m_Ref)
					{
						((IXLogger)m_Utils).Warning("PC will be closed by the command line switch: \"CloseAfterPrinting\"");
						Close();
					}
				}
			}
			finally
			{
				// Runs on every exit path, including early returns and exceptions, unless the job
				// was parked.
				context.stateStatus?.Cleanup();
			}
		}

		/// <summary>
		/// When CompareAdvisor returns false, m_Event.paramStrategy is set before the run starts.
		/// </summary>
		private async Task MoveStrategy(bool onlySelected)
		{
			((IXLogger)m_Utils).Trace("->ProcessFiles()");
			if (!activation.CompareAdvisor())
			{
				m_Event.paramStrategy = true;
			}
			await MapStrategy(onlySelected);
		}

		private async void StartPrinting_btn_Click(object sender, RoutedEventArgs e)
		{
			// While printing the same button means Pause, so the printer and list checks are
			// skipped.
			if (ConcatStatus() == FilterStrategySerializer.Printing)
			{
				((XmlLogger)m_Utils).RestoreOutput();
				m_Utils.AwakeInstance("\"Pause\" button clicked");
			}
			else
			{
				m_Utils.AwakeInstance("\"Start Printing\" button clicked");
				if (!PrinterWrapper.HasInstalledPrinters())
				{
					QueryStrategy();
					return;
				}
				if (FileList_view.Items.Count == 0)
				{
					RichMsgBox.Show("<Bold>" + T._("List of files is empty.") + "</Bold>\n\n" + T._("Please drag and drop your files to the list.\nOr, use the \"Add Documents\" or \"Add Folder\" menu option."));
					return;
				}
				// The combo box wins over stored settings when the printer names differ.
				if (SelectPrinter_cbx.Text != m_Event.ps.PrinterName)
				{
					((XmlLogger)m_Utils).DebugWithDetails("Different printer names!", "Selected in ComboBox: \"" + SelectPrinter_cbx.Text + "\"\nPC current Settings: \"" + m_Event.ps.PrinterName + "\"");
					m_Event.ps.PrinterName = SelectPrinter_cbx.Text;
					((IXLogger)m_Utils).Debug("Printer name was reset to \"" + m_Event.ps.PrinterName + "\"");
				}
			}
			// Only the selection is printed when modelImporter equals AsyncResultType.Schema.
			await MoveStrategy(creator.modelImporter == PrintConductor.Definitions.WriterStrategy.AsyncResultType.Schema);
		}

		/// <summary>
		/// Returns the continue result for every hook name and argument, so the hook checks in
		/// MapStrategy always pass.
		/// </summary>
		private async Task<SchemaItem> SetMapping(string name, object args)
		{
			return new SchemaItem
			{
				_MapperImporter = true,
				m_ParamsImporter = 0
			};
		}

		private async void Window_Closing(object sender, CancelEventArgs e)
		{
			// Offered only when the list is non-empty and m_ClassStrategy is on. Ticking
			// "remember" clears m_ClassStrategy so the prompt is not shown again, and Cancel keeps
			// the window open.
			if (creator.m_ClassStrategy && !EnumerableExtensions.IsEmpty(FileList))
			{
				bool showing_shutdown_blocked_reason = false;
				switch (RichMsgBox.Show(T._("Remember my choice and do not show this dialog again"), ref showing_shutdown_blocked_reason, string.Format(T._("Save current list of documents to be loaded again in the next session of {0}?"), "Print Conductor"), T._("Confirm"), RichMsgBox.ButtonKind.YesNoCancel, System.Windows.MessageBoxImage.Question))
				{
				case RichMsgBox.Result.No:
					creator.workerStrategy = false;
					creator.m_ClassStrategy = !showing_shutdown_blocked_reason;
					break;
				case RichMsgBox.Result.Yes:
					creator.workerStrategy = true;
					creator.m_ClassStrategy = !showing_shutdown_blocked_reason;
					break;
				case RichMsgBox.Result.Cancel:
					e.Cancel = true;
					return;
				}
			}
			// During printing, closing is deferred to the print loop rather than done here.
			if (ConcatStatus() == FilterStrategySerializer.Printing)
			{
				if (RichMsgBox.Show(T._("Printing is in progress.\nAre you sure you want to close?"), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, System.Windows.MessageBoxImage.Question) != RichMsgBox.Result.Yes)
				{
					e.Cancel = true;
					return;
				}
				SetupStatus(FilterStrategySerializer.Closing);
				// The close is cancelled here and only the Closing state is set. The running print
				// loop sees Closing after the end hook and closes the window without showing
				// summaries. The window therefore stays open until printing stops.
				e.Cancel = true;
				return;
			}
			// From here the window is really closing; the file-list state class is disabled before
			// cleanup.
			SetupStatus(FilterStrategySerializer.Closing);
			VisitorWrapper.DisableSingleton();
			if (m_Event.RestorePrinterPropertiesOnExit)
			{
				try
				{
					// Cancel is held true while the handler awaits WriteImporter and set back to
					// false in the finally block.
					e.Cancel = true;
					await WriteImporter();
				}
				finally
				{
					e.Cancel = false;
				}
			}
			// A non-empty list that the user chose not to keep goes through ChangeWrapper.
			if (!creator.workerStrategy && !EnumerableExtensions.IsEmpty(FileList))
			{
				ChangeWrapper();
			}
			// The shutdown order is: the main communicator, the preview instance if one exists,
			// m_Utils, then m_Iterator.
			SearchStrategy();
			((Communicator)m_Event).Cleanup();
			if (m_Proxy != null)
			{
				((IXLogger)m_Utils).Info("Tpp instance for file-preview is closing");
				((Communicator)m_Proxy).Cleanup();
			}
			m_Utils.IncludeInstance();
			m_Iterator.Shutdown();
		}
	}
}
namespace PrintConductor.Classes
{
	/// <summary>
	/// Plain holder of a filter string, a FileType and three integers, with no behaviour of its
	/// own.
	/// </summary>
	internal class HelperMethodClass
	{
		internal string filter;

		internal FileType _Proccesor;

		internal int _Order;

		internal int _Product;

		internal int helper;
	}
}
