/*
 * Drives two printing actions of the Advisor window: editing a printer's properties and making the
 * result its default, and printing one list item. PrintConcreteFile may wait for an empty printer
 * queue and a configured delay. It then repeats print attempts for as long as SetStrategy asks,
 * either adding the file to a single print job or printing it directly, and records each outcome
 * in the shared failedFiles and printedFiles lists. Both methods use m_Event.ps and m_Page: before
 * a printer's devmode is changed, its earlier devmode may be stored in m_Page, and a temporary
 * profile swap is undone before returning.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using PrintConductor.Common;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Structs
{
	public partial class Advisor
	{
		/// <summary>
		/// Opens the properties dialog for the printer chosen in SelectPrinter_cbx. When a devmode
		/// comes back, it is stored in m_Event.ps and made the printer's default on a worker
		/// thread. A null dialog result is treated like OK; only an explicit false cancels.
		/// </summary>
		private async void SetDefaultPrinter(int idx)
		{
			// Loads the current devmode first so it can be saved in m_Page below as the value to
			// restore.
			if(m_Event.ps.Devmode == null)
			{
				m_Event.ps.Devmode = PrinterWrapper.GetDevmode(m_Event.ps.PrinterName);
			}

			string msg;
			bool hasErrorLog;
			byte[] Printer_Devmode;
			bool? result = PrinterWrapper.PrinterPropertiesDialog(this.GetWindowHandle(), SelectPrinter_cbx.Text, out hasErrorLog, out msg, out Printer_Devmode);

			if(hasErrorLog)
			{
				m_Utils.Error("Call PrinterProperties dialog failed. " + msg + "\n");
				return;
			}

			if(result == false) return;

			m_Utils.AwakeInstance("\"Printer properties\" button clicked. dialog OK", true);

			// Мы восстанавливаем только для выбранного.
			if(m_Event.RestorePrinterPropertiesOnExit)
			{
				// Only the first devmode saved per printer name is kept, so repeated edits still
				// restore the state from before the first one.
				if(!m_Page.ContainsKey(m_Event.ps.PrinterName)) m_Page[m_Event.ps.PrinterName] = m_Event.ps.Devmode;
			}

			m_Event.ps.Devmode = Printer_Devmode;

			if(!m_Event.ps.Devmode.IsNullOrEmpty())
			{
				// SetAsDefault runs through Task.Run so the UI thread is not blocked while the
				// printer settings are written.
				if(await Task.Run(() => PrinterWrapper.SetAsDefault(m_Event.ps.PrinterName)))
				{
					// Output is redirected so the success line and any warnings from msg are
					// grouped under one record, then restored.
					var rec = m_Utils.RedirectOutputTo(m_Utils.NewRec_Info($"Printer \"{m_Event.ps.PrinterName}\": the default settings are set successfully"));
					if(!msg.IsNullOrEmpty()) m_Utils.Warning("Some problems have been discovered:\n" + msg);
					m_Utils.RestoreOutput(rec, null);
				}
				else
				{
					m_Utils.Error($"Printer \"{m_Event.ps.PrinterName}\": set PrinterSettingsAsDefault() failed\n" + msg);
				}
			}

			FileList_view.Items.Refresh();
		}

		/// <summary>
		/// Prints one list item and returns its result code, which is also left in
		/// item.m_RepositoryWrapper; zero means success. failedFiles and printedFiles are shared
		/// across calls, and printedFiles also feeds the page numbering of later items.
		/// </summary>
		private async Task<RC> PrintConcreteFile(int itemListIdx, VisitorWrapper item, int setNo, List<TaskProcessor.Communicator.StatisticPrnItem> failedFiles, List<TaskProcessor.Communicator.StatisticPrnItem> printedFiles, TaskProcessor.Communicator.SinglePrintJob spjob, string htmlTemplate_CoverPage, string htmlTemplate_EndCoverPage, string htmlTemplate_AttachmentsCoverPage)
		{
			PrintSettings originalProfile = null;

			// Starts as a printer error so an early return leaves the item marked failed.
			item.m_RepositoryWrapper = RC.ePrinterError;

			try
			{
				// The callback given to the queue wait calls FindAuthentication and always returns
				// false.
				if(creator._StubStrategy && !WaitUntilPrinterQueueIsEmpty(m_Event.ps.PrinterName, delegate
				{
					var rc = GuiWndInfo.FindAuthentication();
					return default(bool);
				}))
				{
					m_Utils.Error("Waiting until printer queue is empty failed (1)");
					return RC.ePrinterError;
				}

				// Optional pause before the item, creator._PredicateStrategy seconds long.
				if((creator._PredicateStrategy > 0) && (_Setter > 0))
				{
					var consumerStatus = TimeSpan.FromSeconds(creator._PredicateStrategy).TotalMilliseconds;
					RoutedEventHandler cancelHandler = delegate
					{
						CancelStrategy = TaskPool.m_CustomImporterStrategy;
					};

					try
					{
						var startTicks = DateTime.Now.Ticks;

						// The progress panel and its cancel button appear only for waits longer
						// than five seconds.
						if(creator._PredicateStrategy > 5)
						{
							CustomProgress_txt.Text = string.Format(T._("Waiting {0} seconds…"), creator._PredicateStrategy);
							CustomProgress_prg.Value = 0;
							CustomProgress_pnl.Visibility = Visibility.Visible;
							CustomProgressCancel_btn.Click += cancelHandler;
						}

						// Waits in 10 ms steps while pumping window messages so the UI stays
						// responsive; a status other than Running ends the item with
						// ePrinterError.
						while(true)
						{
							Thread.Sleep(10);
							Win32.AppProcessMessages();
							Func.DoEvents();
							if(ConcatStatus() != FilterStrategySerializer.Running)
							{
								return RC.ePrinterError;
							}

							var curDiff = TimeSpan.FromTicks(DateTime.Now.Ticks - startTicks).TotalMilliseconds;
							if(curDiff > consumerStatus)
							{
								break;
							}
							else
							{
								// Progress is the elapsed share in percent: with a 10 second
								// delay, 2500 ms elapsed gives 25.
								CustomProgress_prg.Value = 100 * curDiff / consumerStatus;
							}
						}
					}
					finally
					{
						// Runs even when the panel was never shown; removing a handler that was
						// not added does nothing in .NET.
						CustomProgressCancel_btn.Click -= cancelHandler;
						CustomProgress_pnl.Visibility = Visibility.Collapsed;
					}
				}

				item.m_WrapperStrategy = VisitorWrapper.Status.Running;
				FileList_view.Items.Refresh();
				Func.DoEvents();

				m_Utils.FlushInstance(this, item);

				// Each pass is one print attempt; SetStrategy at the end decides whether another
				// pass follows.
				while(true)
				{
					m_Utils.GetPos(ref item.annotationWrapper, ref item.printerWrapper);

					// Remembered so a failure added by this pass can be dropped if the item is
					// retried.
					var lastFailedCount = failedFiles.Count;
					if(await ResetStrategy(item))
					{
						// do...while(false) runs once and lets break leave the printing block
						// early after the single-job path.
						do
						{
							#region printing
							var atKey = new TemplateImporterDef();
							var variablesX = new Utils.IniFile();

							var itemIdx = FileList_view.Items.IndexOf(item);
							// Macro values are 1-based: the first list item in the first set gives
							// ListItemNo 1 and SetNo 1.
							variablesX.SetInt("MacrosInfo", "ListItemNo", itemIdx + 1);
							variablesX.SetInt("MacrosInfo", "SetNo", setNo + 1);

							atKey.m_SchemaStatus = new Tp_PrintPageNumbering() { startNumber = 0 };
							// Page numbering starts at 0 and is advanced by each file already
							// printed in this run, so macros in this item continue the count.
							printedFiles.ForEach(atKey.ChangeModel);

							atKey.m_SchemaStatus.Set(variablesX, "MacrosInfo", "");

							// With a single print job, the file is only added to that job and the
							// direct printing below is skipped.
							if(spjob != null)
							{
								var description = EditOperationsHelper.MakeSectionName(1023, (ProcId)102);
								// When MapStatus is true, the text watermark is written into a
								// temporary edit-operation section for the AddFile call and
								// removed right after it.
								if(MapStatus())
								{
									spjob.applyAllEditOpersWhenCnv2PDF = true;
									creator.m_DefinitionStrategy.ps.pagesCollage.printTextWatermark.Set(creator.m_DefinitionStrategy.EditOperSettings, description, null);
								}

								item.m_RepositoryWrapper = spjob.AddFile(item.ConcatReg(), item.Archive, htmlTemplate_CoverPage, htmlTemplate_EndCoverPage, htmlTemplate_AttachmentsCoverPage, item.methodStrategy?.MoveSingleton("Query"), variablesX);
								if(MapStatus())
								{
									creator.m_DefinitionStrategy.EditOperSettings.RemoveSection(description);
								}

								if(item.m_RepositoryWrapper == 0)
								{
									item.LoginSingleton();
								}
								else
								{
									failedFiles.Add(new TaskProcessor.Communicator.StatisticPrnItem()
									{
										srcFilepath   = item.ConcatReg(),
										filepath      = item.ConcatReg(),
										rc            = item.m_RepositoryWrapper,
										srcListIdx    = itemIdx,
									});
								}

								break;
							}

							var additionalIni = new Utils.IniFile();

							additionalIni.SetString("Localization", "Language", m_Iterator.m_ExporterStrategy, 0);

							var autoReconnect = false;
							// A per-item printer profile that differs from the default replaces
							// m_Event.ps with a clone for this attempt; originalProfile keeps the
							// shared one so it can be put back after printing or in finally.
							if(item.HasSeparateSettings)
							{
								if(!TaskProcessor.Communicator.Tp_PrinterProfileExtensions.IsNullOrEmpty(item.PrinterProfile))
								{
									var defaultProfile = m_Event.DefineValue();
									if(!item.PrinterProfile.Equals(ref defaultProfile))
									{
										originalProfile = m_Event.ps;

										m_Event.ps = m_Event.ps.Clone();
										if(m_Event.ps.PrinterName != item.PrinterProfile.printerName)
										{
											m_Event.ps.PrinterName = item.PrinterProfile.printerName;
										}

										m_Event.ps.Devmode = item.PrinterProfile.devmode;

										// A failed queue wait or devmode change sets
										// autoReconnect, which skips PrintFile so the error code
										// set here becomes the result.
										if(!WaitUntilPrinterQueueIsEmpty(m_Event.ps.PrinterName, GuiWndInfo.CancelAuthentication))
										{
											m_Utils.Error("Waiting until printer queue is empty failed (2)");
											item.m_RepositoryWrapper = RC.ePrinterError;
											autoReconnect = true;
										}

										m_Utils.Info($"Try to set custom Devmode");

										// Stores the printer's current devmode once, before
										// CloneWrapper changes it, so it can be restored later.
										if(!m_Page.ContainsKey(m_Event.ps.PrinterName)) m_Page[m_Event.ps.PrinterName] = PrinterWrapper.GetDevmode(m_Event.ps.PrinterName);
										if(!CloneWrapper(m_Event.ps.PrinterName, m_Event.ps.Devmode, out var log))
										{
											m_Utils.Error($"Set Devmode failed: {log}");
											item.m_RepositoryWrapper = RC.eTimeIsOut;
											autoReconnect = true;
										}

										if(originalProfile.PrinterName == m_Event.ps.PrinterName)
										{
											m_Event.proccesorStrategy   = true;
											m_Event._ProductStrategy    = true;
										}

										additionalIni.SetBool("Query", "StartPrintSession", true, 0);
									}
								}

								// The profile is cleared while the Query settings are stored on
								// the item and put back afterwards.
								var profile = item.PrinterProfile;
								item.PrinterProfile = null;
								item.methodStrategy.MapSingleton("Query", additionalIni);
								item.PrinterProfile = profile;
							}

							if(m_Event.PrintCoverPage && !htmlTemplate_CoverPage.IsNullOrEmpty())
							{
								// Templates are passed as UTF-16 byte blobs, and only when the
								// matching option is on and the template is not empty.
								additionalIni.SetBlob("Query", "CoverPageTemplate", htmlTemplate_CoverPage.ToUtf16ByteArray());
							}
							if(m_Event.PrintEndCoverPage && !htmlTemplate_EndCoverPage.IsNullOrEmpty())
							{
								additionalIni.SetBlob("Query", "EndCoverPageTemplate", htmlTemplate_EndCoverPage.ToUtf16ByteArray());
							}
							if(m_Event.PrintCoverPageBeforeAttachments && !htmlTemplate_AttachmentsCoverPage.IsNullOrEmpty())
							{
								additionalIni.SetBlob("Query", "AttachmentsCoverPagePageTemplate", htmlTemplate_AttachmentsCoverPage.ToUtf16ByteArray());
							}

							// _Code is a one-shot flag: only the next item printed here requests a
							// new print session.
							if(_Code)
							{
								additionalIni.SetBool("Query", "StartPrintSession", true, 0);
								_Code = false;
							}

							additionalIni.Add(variablesX, true);

							var printParam = new TaskProcessor.Communicator.Printer.PrintFileParam()
							{
								additionalIni    = additionalIni,
							};

							// Edit-operation settings are swapped for this item's page numbering
							// model only around PrintFile and restored right after.
							var tmplIni = m_Event.EditOperSettings;
							var tmpxIni = atKey.SortModel();
							if(tmpxIni != null)	m_Event.EditOperSettings = tmpxIni;
								if(!autoReconnect)
								{
									item.m_RepositoryWrapper = m_Event.PrintFile(new FileSource(item.ConcatReg(), item.Archive, item.ReflectReg()), printParam);
								}
							m_Event.EditOperSettings = tmplIni;

							// Restores the shared settings as soon as the attempt finishes so the
							// next pass or item starts from them.
							if(originalProfile != null)
							{
								m_Event.ps = originalProfile;
								originalProfile = null;
							}

							if(item.m_RepositoryWrapper == 0)
							{
								item.LoginSingleton();

								if(!printParam.printedFiles.IsNullOrEmpty())
								{
									// Each tuple from PrintFile is recorded under the list item's
									// source path, with its first value as the output path and the
									// second and third as srcf and printedPages.
									foreach(var it in printParam.printedFiles)
									{
										printedFiles.Add(new TaskProcessor.Communicator.StatisticPrnItem()
										{
											srcFilepath   = item.ConcatReg()   ,
											filepath      = it.Item1           ,
											srcf          = it.Item2           ,
											printedPages  = it.Item3           ,
										});
									}
								}
							}
							else
							{
								failedFiles.Add(new TaskProcessor.Communicator.StatisticPrnItem()
								{
									srcFilepath   = item.ConcatReg(),
									filepath      = item.ConcatReg(),
									rc            = item.m_RepositoryWrapper,
									srcListIdx    = itemIdx,
								});
							}
							#endregion
						} while(false);
					}

					m_Utils.GetPos(ref item._IndexerWrapper, ref item.printerWrapper);

					SetStrategy(item, out var pasteOut);
					if(!pasteOut)
					{
						break;
					}

					// If this attempt added a failure and the item will be retried, that entry is
					// removed so only the last attempt's outcome remains.
					if(failedFiles.Count == lastFailedCount + 1)
					{
						failedFiles.RemoveAt(failedFiles.Count - 1);
					}
				}

				// A cancelled item is marked Paused, not Error; only a success increments
				// creator._ValueImporter.
				if(item.m_RepositoryWrapper == RC.eCancelled)
				{
					item.m_WrapperStrategy = VisitorWrapper.Status.Paused;
				}
				else
				if(item.m_RepositoryWrapper == 0)
				{
					item.m_WrapperStrategy = VisitorWrapper.Status.Completed;
					creator._ValueImporter++;
				}
				else
				{
					item.m_WrapperStrategy = VisitorWrapper.Status.Error;
				}

				FileList_view.Items.Refresh();
				Func.DoEvents();
			}
			catch(Exception ex)
			{
				m_Utils.Error(ex.ToString());

				// The message box is skipped when IncludeWrapper() returns true; the exception is
				// logged in either case.
				if(!IncludeWrapper())
				{
					RichMsgBox.Show(string.Format(T._("Document \"{0}\" throws an exception:\n\n"), item.ConcatReg()) + ex.ToString(),
									T._("Exception"),
									RichMsgBox.ButtonKind.eOK,
									MessageBoxImage.Error);
				}
				return RC.eFailed;
			}
			finally
			{
				// Undoes a profile swap left in place by an exception so m_Event.ps does not keep
				// an item's settings.
				if(originalProfile != null)
				{
					m_Event.ps = originalProfile;
					originalProfile = null;
				}
			}

			return item.m_RepositoryWrapper;
		}
	}
}
