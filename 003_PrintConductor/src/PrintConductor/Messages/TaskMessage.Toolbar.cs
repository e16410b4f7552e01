/*
 * Toolbar, menu and status-bar logic for the document print window, run on the WPF UI thread
 * except for the preview loader. Toolbar handlers open the settings, INI, log and error-detail
 * dialogs, import and export the file list, and build the printer context menu. The printer combo
 * box is filled from the installed printers; when a new printer is picked, per-file printing
 * settings are reset unless the models match. Status-bar and button texts are computed from the
 * list contents and from the state returned by ForgotWatcher. Preview images load on a thread-pool
 * task that shares the _Server busy flag, the pending task _Proccesor (guarded by m_Printer) and
 * FlushModel().Cancel with the UI-side handlers.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.ComponentModel;
using System.IO;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Threading;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using System.Globalization;
using Microsoft.Win32;
using TaskProcessor.Communicator;
using PrintConductor.Dictionaries;
using PrintConductor.Visitors;
using PrintConductor.Common;
using PrintConductor.Consumers;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles.WindowChrome_Style;



namespace PrintConductor.Messages
{
	/// <summary>
	/// Логика взаимодействия для TaskMessage.xaml
	/// </summary>
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
		#region Toolbar Buttons

		/// <summary>
		/// Sets m_Object.m_ItemComparator before the emptiness check, so a failed
		/// DefineAuthentication is recorded even when no menu is shown. Then pops up one menu item
		/// per entry of interpreter.selected, labelled with Item1, below the clicked control.
		/// </summary>
		void ResetContainer(object sender, RoutedEventArgs e)
		{
			if (!activation.DefineAuthentication())
			{
				m_Object.m_ItemComparator = true;
			}

			if (interpreter.selected.IsNullOrEmpty())
			{
				return;
			}

			var menu = new ContextMenu();
			int index = 0;
			foreach (var printer in interpreter.selected)
			{
				var menuItem = new MenuItem { Header = printer.Item1 };
				// The position is copied into a per-iteration local; if the lambda captured index
				// itself, every item would pass the final count after the loop.
				int itemIndex = index++;
				menuItem.Click += (s, args) => InterruptContainer(printer, itemIndex);
				menu.Items.Add(menuItem);
			}

			menu.Placement = PlacementMode.Bottom;
			menu.PlacementTarget = sender as UIElement;
			menu.IsOpen = true;
		}

		#region Settings

		/// <summary>
		/// The dialog branch runs only with a null sender. A call from the UI, which has a sender,
		/// is handed to StopContainer together with this method as a delegate and a null sender.
		/// </summary>
		void DestroyContainer(object sender, RoutedEventArgs e)
		{
			if (sender != null)
			{
				StopContainer(DestroyContainer, null, e);
				return;
			}

			var setSettingsForm = new FacadeModelVisitor { Owner =  this };

			// GetValueOrDefault turns a null dialog result into false, so Cancel and a closed
			// window both leave without logging or refreshing.
			if (!setSettingsForm.ShowDialog().GetValueOrDefault())
				return;

			// The bool argument is true here, while the other dialog handlers in this class pass
			// false.
			config.ExcludeProperty("\"Settings\" button clicked. dialog OK", true);

			ComputeThread();

			InvokeContainer();
		}

		#endregion Settings

		#region Edit

		/// <summary>
		/// Saves mapping before the dialog opens, because the dialog is built on mapping.FilePath.
		/// On OK it saves again after VerifyContainer and only then calls ConcatContainer and
		/// CallContainer; on Cancel nothing after the first save runs.
		/// </summary>
		void StartContainer(object sender, ExecutedRoutedEventArgs e)
		{
			var editIniForm = new CodeModel(mapping.FilePath) { Owner =  this };
			// The window is registered with _Dispatcher as a dialog before its schema and
			// m_Facade.filterComparator are set up.
			_Dispatcher.CancelUtils(editIniForm, WindowKind.Dialog);
			editIniForm._InvocationModel._SchemaModel = new ValModel.DescriptorBase(SearchModel);

			m_Facade.filterComparator = UpdateThread();

			mapping.Save(); 

			if (!editIniForm.ShowDialog().GetValueOrDefault())
				return;

			config.ExcludeProperty("Edit INI file dialog OK", false);

			VerifyContainer();

			mapping.Save();

			ConcatContainer();
			
			CallContainer();
		}


		#endregion Edit

			#region Help Menu

		/// <summary>
		/// The Tag window opens only when CanUpdateNonEmptyList is true and the static Tag.m_Proc
		/// flag is false. It is owned by the application's main window rather than by this window.
		/// </summary>
		void ReadContainer(object sender, ExecutedRoutedEventArgs e)
		{
			if (CanUpdateNonEmptyList && !PrintConductor.Messages.Tag.m_Proc)
			{
				new Tag { Owner = Application.Current.MainWindow }.SetBase();
			}
		}

		/// <summary>
		/// Sends a fresh IniFile that holds only Interface/SwitchVisibility = true. The refresh
		/// flag is set only after SendCommand returns.
		/// </summary>
		void ComputeContainer(object sender, ExecutedRoutedEventArgs e)
		{
			Utils.IniFile editor = new Utils.IniFile();

			editor.SetBool("Interface", "SwitchVisibility", true);

			m_Object.SendCommand(editor);

			m_Object.refreshExecutorSettings = true;
		}
		#endregion Help Menu

		#region Show History, Add File, Remove File
		void IncludeContainer(object sender, ExecutedRoutedEventArgs e)
		{
			// Toggles between History and None; any other current value also switches to History.
			if (_Dispatcher.m_RoleComparator.m_PrototypeComparator == HelperComparator.SpecialAttr.History)
			{
				_Dispatcher.m_RoleComparator.m_PrototypeComparator = HelperComparator.SpecialAttr.None;
			}
			else
			{
				_Dispatcher.m_RoleComparator.m_PrototypeComparator = HelperComparator.SpecialAttr.History;
			}
			RegisterContainer(false);
		}

		void RemoveContainer(object sender, ExecutedRoutedEventArgs e)
		{
			RevertThread();
		}

		void CountContainer(object sender, RoutedEventArgs e)
		{
			AddContainer();
		}
		#endregion Show History, Add File, Remove File

		#region Save / Load File List

		/// <summary>
		/// This method is invoked when the user clicks on "Export File List" toolbar button.
		/// </summary>
		void FlushContainer(object sender, RoutedEventArgs e)
		{
			// Uses an invariant-culture timestamp with hyphens instead of colons, because colons
			// are not allowed in Windows file names, e.g. "File list (2020-01-31 14-05-09)".
			var defaultFilename = "File list (" + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture) + ")";

			string filepath;
			// _TaskComparator is passed both as an out argument and by value. The by-value
			// argument is read before the call, so the dialog receives the previous value and
			// writes the new one back into the same field. DefineModel is handed to the extra
			// "Options…" button.
			var isSaved = Utils.Win32.FileSaveDialogWithExtraButton(this.GetWindowHandle(), out filepath, out _Dispatcher.m_RoleComparator._TaskComparator,
												Utils.Localization.T._("Export file list", ""), Utils.Localization.T._("File list (*.flist)|*.flist|File list (*.txt)|*.txt|File list (*.csv)|*.csv|All Files (*.*)|*.*", ""),
												_Dispatcher.m_RoleComparator._TaskComparator, _Dispatcher.m_RoleComparator._ProductComparator, defaultFilename,
												Utils.Localization.T._("Options…", ""), DefineModel);

			if (isSaved)
			{
				config.ExcludeProperty("\"Save List\" dialog OK", false);
				// Remembers the folder of the chosen file so the next export starts there.
				_Dispatcher.m_RoleComparator._ProductComparator = Utils.LongPath.GetDirectoryName(filepath);

				ReflectContainer(filepath);
			}
		}
		void RevertContainer(object sender, RoutedEventArgs e)
		{
			var openDialog = new OpenFileDialog
			{
				Title = Utils.Localization.T._("Import file list", ""),
				Filter = Utils.Localization.T._("File list (*.flist;*.txt;*.xlsx;*.xls)|*.flist;*.txt;*.xlsx;*.xls;*.csv|All Files (*.*)|*.*", "")
			};

			// The last import folder is used only while it still exists; otherwise the dialog
			// picks its own start folder.
			if (FSExtensions.FolderExists(_Dispatcher.m_RoleComparator._WrapperComparator))
			{
				openDialog.InitialDirectory = _Dispatcher.m_RoleComparator._WrapperComparator;
			}

			if (openDialog.ShowDialog() == false)
			{
				return;
			}

			config.ExcludeProperty("\"Load List\" dialog OK", false);

			// Stores the import folder before parsing, so it is remembered even if the load fails.
			_Dispatcher.m_RoleComparator._WrapperComparator = LongPath.GetDirectoryName(openDialog.FileName);
			int num = 0;
			// The document count returned in num is not used; CountThread runs only when the whole
			// load reports Success.
			RC rC = PatchContainer(openDialog.FileName, true, out num, true);
			if (rC == RC.Success)
			{
				CountThread();
			}
		}
		#endregion Load File List

		#region Other

		/// <summary>
		/// This method shows the error details of the file list item the event came from.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void PrintComparator(object sender, RoutedEventArgs e)
		{
			// An empty string marks that no temporary file was created, so the finally block knows
			// whether there is anything to delete.
			string text = "";
			try
			{
				// Walks up from the clicked element to its row container. IndexFromContainer
				// returns -1 when the click did not come from a generated list row.
				ListViewItem listViewItem = Utils.Func.FindVisualAncestor<ListViewItem>((DependencyObject)e.OriginalSource);
				int index = FileList_view.ItemContainerGenerator.IndexFromContainer(listViewItem);
				if (index == -1)
				{
					return;
				}

				AccountContainer accountContainer = FileList_view.Items[index] as AccountContainer;
				// Gets a unique path such as "log-part….xml" in the temp folder, so concurrent
				// viewers do not overwrite each other's extracts.
				text = FSExtensions.GetUniqueFilepath(m_Object.TempFolderPath, "log-part", "xml");
				// Extracts the log section identified by the item's three fields into the temp
				// file; the viewer opens only if extraction returns Success.
				if (((IXLogger)config).GetPart(accountContainer.readerContainer, accountContainer.m_ProducerContainer, accountContainer.prototypeContainer, text) == RC.Success)
				{
					ParameterComparator printErrorDetailsTask = new ParameterComparator(Utils.Localization.T._("View error details", ""))
					{
						Owner = this
					};
					printErrorDetailsTask.SetupProperty(text);
				}
			}
			finally
			{
				// Runs on every exit path, including the early return and exceptions. The temp
				// file therefore exists only while SetupProperty is running.
				if (text != "")
				{
					FSExtensions.DeleteFile(text);
				}
			}
		}

		/// <summary>
		/// This method is invoked when the user clicks on "View Log" toolbar button.
		/// </summary>
		void EnableComparator(object sender, ExecutedRoutedEventArgs e)
		{
			// Opens the same viewer class as the error details, on the file at config.Path.
			ParameterComparator instance = new ParameterComparator(Utils.Localization.T._("View log", ""))
			{
				Owner = this
			};
			instance.ManageProperty(config.Path);
		}

		/// <summary>
		/// This method is invoked when the selection in the file list changes.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void ChangeComparator(object sender, SelectionChangedEventArgs e)
		{
			// Notifies the bindings that depend on the selection so that toolbar buttons
			// re-evaluate their state.
			OnPropertyChanged("CanUpdateSelectedItems");
			OnPropertyChanged("IsStartStopButtonEnabled");
			OnPropertyChanged("StartStopBtnProperty");
			if (ReflectWatcher())
			{
				if (!(FileList_view.SelectedItem is AccountContainer forgotConductor))
				{
					return;
				}

				// Records the new selection as the pending preview under the lock before starting
				// the worker. A worker that is already running picks it up after its current load
				// is cancelled.
				CancelComparator(forgotConductor);
				// The preview loads on the thread pool; CalculateComparator itself queues all UI
				// changes through Dispatcher.
				Task.Factory.StartNew(() => CalculateComparator(forgotConductor));
			}
		}

		/// <summary>
		/// This method is invoked when the user selects a printer from the list.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void VerifyComparator(object sender, SelectionChangedEventArgs e)
		{
			// Continues only when the selection is a ComboBoxItem whose Content is a non-empty
			// string; PrepareComparator builds items of exactly this form.
			if (!(sender is ComboBox comboBox))
			{
				return;
			}

			if (!(comboBox.SelectedItem is ComboBoxItem comboBoxItem))
			{
				return;
			}

			if (!(comboBoxItem.Content is string text) || text.IsNullOrEmpty())
			{
				return;
			}

			string previousPrinter = m_Object.ps.PrinterName;
			bool isSameModel = false;
			// Models are compared only when m_IdentifierComparator is set; otherwise isSameModel
			// stays false and per-file settings are always reset.
			if (_Dispatcher.m_RoleComparator.m_IdentifierComparator)
			{
				// On a mismatch, rc tells the cases apart: Success means the models really differ
				// and is logged as a warning, while any other code means the comparison failed and
				// is logged as an error.
				isSameModel = PrinterWrapper.AreTwoPrintersTheSameModel(previousPrinter, text, true, out RC rc, out string message);
				if (!isSameModel)
				{
					if (rc == RC.Success)
					{
						((IXLogger)config).Warning(message);
					}
					else
					{
						((IXLogger)config).Error("Error during comparing printer models: " + message);
					}
				}
			}

			// The new printer name is stored before the per-file reset, whether or not the models
			// match.
			m_Object.ps.PrinterName = text;
			((IXLogger)config).Info(isSameModel
				? "Selected printer: \"" + text + "\" probably the same model as the previouis printer \"" + previousPrinter + "\". Printer-specific settings remain unchanged"
				: "Selected printer: \"" + text + "\"");

			if (isSameModel)
			{
				return;
			}

			bool isChanged = false;
			// Only items with separate settings are touched. Each one takes the global duplex mode
			// and paper source, plus its own new dictionary built from the global tray map, so
			// items never share one dictionary instance.
			foreach (AccountContainer item in FileList_view.Items)
			{
				if (item.HasSeparateSettings)
				{
					item.RegisterAlgo(m_Object.ps.duplexMode);
					item.RunAlgo(m_Object.ps.paperSourceForDocument);
					item.TrayIdForPages = new Dictionary<string, int>(m_Object.ps.trayIdForPages);
					isChanged = true;
				}
			}

			// The list is redrawn only when at least one item was changed.
			if (isChanged)
			{
				FileList_view.Items.Refresh();
			}
		}
		#endregion Other
		#endregion Commands

		#region Update UI Elements
		/// <summary>Status bar text depending on the current print job execution status.</summary>
		public string SBInfo_Status
		{
			get
			{
				// An empty list overrides every job state.
				if (FileList_view.HasItems == false)
					return Utils.Localization.T._("Please add documents or folders to the list", "");

				var status = "";

				switch (ForgotWatcher())
				{
					// PrintModel and any state not listed below both show "Ready to print".
					case StructModelVisitor.PrintModel:
					default:
						status = Utils.Localization.T._("Ready to print", "");
						break;
					case StructModelVisitor.PerformModel:
						{
							// A non-negative m_Request inside the list range is a document index
							// shown 1-based, out of the count of valid items. For example,
							// m_Request 2 with 5 valid items gives "document 3 of 5". Because
							// invalid items are left out of the total, it can be smaller than
							// Items.Count.
							if (m_Request >= 0 && m_Request < FileList_view.Items.Count)
							{
								int num = ForgotComparator();

								if (_Dispatcher.PatchUtils())
								{
									status = string.Format(Utils.Localization.T._("Preparing {0} document of {1}", ""), m_Request + 1, num);
								}
								else
								{
									status = string.Format(Utils.Localization.T._("Printing {0} document of {1}", ""), m_Request + 1, num);
								}
							}
							else
							{
								// Negative values outside the index range are status codes -1 to
								// -4; any other value leaves the status text empty.
								switch (m_Request)
								{
									case -1:
										status = Utils.Localization.T._("Printing in single job mode...", "");
										break;

									case -2:
										status = Utils.Localization.T._("Printing report page...", "");
										break;

									case -3:
										status = Utils.Localization.T._("Printing is paused", "");
										break;

									case -4:
										status = Utils.Localization.T._("Waiting until printer queue is empty", "");
										break;
								}
							}
							break;
						}

					case StructModelVisitor.MapModel:
						status = Utils.Localization.T._("Loading files...", "");
						break;

					case StructModelVisitor.LoadModel:
						status = Utils.Localization.T._("Cancelling...", "");
						break;

					case StructModelVisitor.AttachModel:
						status = Utils.Localization.T._("Printing is paused", "");
						break;
				}
				return status;
			}
		}

		/// <summary>Number of documents in the list or "List is empty".</summary>
		public string SBInfo_List
		{
			get
			{
				if (FileList_view.HasItems == false)
					return Utils.Localization.T._("List of documents is empty", "");

				// While files are loading (MapModel) the list summary is blank, so that partial
				// counts are not shown.
				if (ForgotWatcher() == StructModelVisitor.MapModel)
					return "";
				else if (IsPagesColumnVisible)
				{
					int num = ConcatComparator(out int num2, out int num3);
					// With 3 documents totalling 10 pages and ranges that select 7, the longer
					// form reads "10 pages in total, 7 will be printed"; when both numbers are
					// equal the shorter form is used.
					if (num2 == num3)
					{
						return string.Format(Utils.Localization.T._("{0} documents in the list\n{1} pages in total", ""), num, num2);
					}

					return string.Format(Utils.Localization.T._("{0} documents in the list\n{1} pages in total, {2} will be printed", ""), num, num2, num3);
				}
				else
				{
					return string.Format(Utils.Localization.T._("{0} documents in the list", ""), ForgotComparator());
				}
			}
		}

		/// <summary>
		/// Swaps the start button between the animated and the static icon templates defined in the
		/// window resources.
		/// </summary>
		void ValidateComparator()
		{
			StartButton_btn.IconTemplate = (this.Resources["StartIconAnimated"] as DataTemplate);
		}
		void TestComparator()
		{
			StartButton_btn.IconTemplate = (this.Resources["StartIcon"] as DataTemplate);
		}
		/// <summary>Calculate the number of documents and the total number of pages in the list, including specified page range(s).</summary>
		int ConcatComparator(out int totalPages, out int totalPrintedPages)
		{
			totalPages = 0;
			totalPrintedPages = 0;
			int num = 0;
			foreach (AccountContainer fileList in FileList)
			{
				if (fileList.RegisterException() == RC.Success)
				{
					num++;
					// Items whose page count is not positive count as one page. For example,
					// methodContainer 0 adds 1 to totalPages and passes 1 to CloneModel.
					int a = ((fileList.methodContainer > 0) ? fileList.methodContainer : 1);

					totalPages += a;
					// Uses the item's own page range when it has separate settings, and otherwise
					// the global m_Object.pageRange.
					totalPrintedPages += CloneModel(a, (!fileList.HasSeparateSettings) ? m_Object.pageRange : fileList.writerContainer.m_ClassContainer);
				}
			}
			return num;
		}

		/// <summary>
		/// Counts the items whose RegisterException returns Success, matching the document count
		/// from ConcatComparator without summing pages.
		/// </summary>
		int ForgotComparator()
		{
			int num = 0;
			foreach (AccountContainer item in FileList)
			{
				if (item.RegisterException() == RC.Success)
				{
					num++;
				}
			}
			return num;
		}

		#endregion


		#region ComboBox SelectPrinter

		private RC PrepareComparator(string i)
		{
			// The combo box is cleared first, so a failed query leaves it empty.
			SelectPrinter_cbx.Items.Clear();

			// Update printers list
			var printers = PrinterWrapper.GetInstalledPrinters();
			if (printers.IsNullOrEmpty() == true)
			{
				// UpdateComparator tells the user why the list is empty before the error code is
				// returned.
				UpdateComparator();

				// There are no printers installed or we failed to query the spooler.
				return (RC)ErrorCodes.NoPrintersInstalledError;
			}

			// The preferred name is dropped when remembering is off, or when that printer is no
			// longer installed; the Windows default printer is then used.
			if (m_Object.RememberPrinterNameAndSettings == false)
				i = null;

			// Forget the printer name if that printer is not installed
			if (i.IsNullOrEmpty() == false && printers.Contains(i) == false)
				i = null;

			// If it's empty - look for the default one
			if (i.IsNullOrEmpty())
				i = PrinterWrapper.GetDefaultPrinter();

			foreach (string printer in printers)
			{
				var item = new ComboBoxItem();
				item.Content = printer;
				item.Tag = "";

				var index = SelectPrinter_cbx.Items.Add(item);
				// Only the entry that exactly matches the chosen name is selected; string
				// comparison here is case-sensitive.
				if (i.IsNullOrEmpty() == false && printer == i)
					SelectPrinter_cbx.SelectedIndex = index;
			}

			// Select first printer in the list if we failed to select anything so far
			if (SelectPrinter_cbx.SelectedIndex == -1)
				SelectPrinter_cbx.SelectedIndex = 0;

			return RC.Success;
		}

		#endregion ComboBox SelectPrinter

		#region File List Methods

		#region Printing Commands

		#endregion Printing Commands

		#region File List Columns


		private void InitComparator(AccountContainer task)
		{
			// Only items that pass RegisterException can be edited. The dialog is told whether
			// more than one row is selected.
			if (task.RegisterException() != RC.Success)
			{
				return;
			}

			if (!new IssuerContainer(task, FileList_view.SelectedItems.Count > 1)
			{
				Owner = this
			}.ShowDialog().GetValueOrDefault())
			{
				return;
			}

			// This is necessary to replicate the same settings to all selected files
			foreach (AccountContainer selectedItem in FileList_view.SelectedItems)
			{
				if (selectedItem != task)
				{
					// Every other selected item receives the result of LogoutException on the
					// edited item's settings, or null when those settings are null.
					selectedItem.writerContainer = (task.writerContainer?.LogoutException());
				}
			}
			FileList_view.Items.Refresh();
		}
		#endregion File List Columns


		#region File list Events

		#endregion File list Events

		#region Preview

		public string PreviewText
		{
			get
			{
				// The loading text takes priority; null is returned only when an image is present
				// and no load is running.
				if (_Server)
				{
					return Utils.Localization.T._("Preview is loading…", "");

				}
				if (Preview_img.Source == null)
				{
					if (FileList_view.SelectedItems.Count > 0)
						return Utils.Localization.T._("No preview available.", "");
					else
						return Utils.Localization.T._("Select a file to preview.", "");
				}
				return null;
			}
		}

		private bool ReflectWatcher()
		{
			// The preview runs only when the preview option is on and the list has at least one
			// entry.
			return _Dispatcher.m_RoleComparator.stubComparator._CustomerModel && FileList.Count > 0;
		}

		private void CalculateComparator(AccountContainer task)
		{
			List<Utils.Archive.Entry> embedsList = default;

			// Returns at once when the task is the same object as m_Parameter, which
			// PatchComparator clears to null.
			if (task == m_Parameter)
			{
				return;
			}

			// Already in progress
			if (_Server)
			{
				// Request cancel
				FlushModel().Cancel = true;
				return;
			}

			_Server = true;

			try
			{
				// Clear / reset preview
				Dispatcher.BeginInvoke(new Action(WriteList), DispatcherPriority.ContextIdle);

				FlushModel().paramComparator = true;

				ImageSource img = null;
				RC ret = RC.Success;
				var embedsStr = "";

				while (true)
				{
					// Each pass reads the task's source, archive and password fresh, so a pass
					// after a switch uses the new task's data.
					ret = FlushModel().GetDocumentPreview(task.ConcatAlgo(), task.Archive, FlushModel().TempFolderPath, out img, FlushModel().srcPwd);
					if (ret == RC.Success)
					{
						if (m_Facade.stubComparator._PublisherModel)
						{
							// A known page count is used directly; only when methodContainer is
							// not positive is the document opened again to count its pages.
							if (task.methodContainer > 0)
							{
								embedsStr += string.Format("\n\nPages: {0}", task.methodContainer);
							}
							else if (FlushModel().GetPagesCount(task.ConcatAlgo(), task.Archive, out var pagesCount, true, m_Facade.m_ClientComparator, FlushModel().srcPwd) == RC.Success)
							{
								embedsStr += string.Format("\n\nPages: {0}", pagesCount);
							}
						}

						// Only page "1" is measured. Its width and height are shown with two
						// decimals, e.g. "Size: 210.00 x 297.00 mm".
						if (m_Facade.stubComparator.m_ParamsModel && (FlushModel().GetPageSizes(task.ConcatAlgo(), task.Archive, "1", true, FlushModel().srcPwd, out var lst, out var unit) == RC.Success))
						{
							embedsStr += string.Format("\n\nSize: {0:0.00} x {1:0.00} {2}", lst[0].Item2, lst[0].Item3, unit);
						}

						if (m_Facade.stubComparator.m_MockModel && FilesInfo.CanHasAttachments(task.ConcatAlgo()) && (FlushModel().GetAttachments(task.ConcatAlgo(), task.Archive, ref embedsList, ref FlushModel().srcPwd) == RC.Success) && !embedsList.IsNullOrEmpty())
						{
							embedsStr += string.Format("\n\n{0} ", embedsList.Count) + Utils.Localization.T._("Embedded file(s):", "");
							foreach (Utils.Archive.Entry item in embedsList)
							{
								embedsStr += "\n\t" + item.path;
							}
						}
					}

					// Any result other than Canceled, whether success or an error, ends the loop.
					if (ret != RC.Canceled)
						break;

					lock (m_Printer)
					{
						// After a cancel, the loop restarts only if a different task is pending.
						// It takes that task, clears the pending slot and resets Cancel; otherwise
						// the loop stops.
						if (task != _Proccesor && _Proccesor != null)
						{
							// Task changed, launch the new one
							task = _Proccesor;

							_Proccesor = null;

							FlushModel().Cancel = false;

							continue;
						}
					}
					break;
				}
				// Runs after any result, so a failed or abandoned load replaces the image with
				// null and still makes the pane visible.
				Dispatcher.BeginInvoke((Action)delegate
				{
					Preview_grd.Visibility = Visibility.Visible;

					Preview_img.Opacity = 1.0;
					Preview_img.Source = img;
					Preview_img.ToolTip = embedsStr;
					Preview_img.Visibility = Visibility.Visible;
				}, DispatcherPriority.ContextIdle);
			}
			catch
			{
			}
			finally
			{
				// These flags are reset on every exit, so a later selection can start a new load.
				FlushModel().Cancel = false;
				FlushModel().paramComparator = false;
				_Server = false;
			}
		}

		/// <summary>
		/// A null argument clears the pending task, so a cancelled worker stops instead of
		/// switching.
		/// </summary>
		private void CancelComparator(AccountContainer instance)
		{
			lock (m_Printer)
			{
				_Proccesor = instance;
			}
		}

		private void ShowPreviewPane()
		{
			if (Preview_grd.Visibility != Visibility.Visible)
			{
				Preview_grd.Visibility = Visibility.Visible;
				Preview_spt.Visibility = Visibility.Visible;
				// Opens the pane at 200 pixels wide with a 150-pixel minimum, then calls
				// SearchComparator.
				Preview_col.Width = new GridLength(200.0);
				Preview_col.MinWidth = 150.0;
				SearchComparator();
			}
		}

		private void PostComparator()
		{
			if (Preview_grd.Visibility == Visibility.Visible)
			{
				Preview_grd.Visibility = Visibility.Collapsed;
				Preview_spt.Visibility = Visibility.Collapsed;
				// The collapsed pane gives its column back: width Auto and no minimum.
				Preview_col.Width = GridLength.Auto;
				Preview_col.MinWidth = 0.0;
			}
		}

		private void PatchComparator()
		{
			// While a load runs, this cancels it and clears the pending task so the worker ends;
			// when idle, it calls SearchComparator and forgets m_Parameter.
			if (_Server)
			{
				FlushModel().Cancel = true;
				CancelComparator(null);
			}
			else
			{
				SearchComparator();
				CancelComparator(null);
				m_Parameter = null;
			}
		}

		internal void SortComparator()
		{
			if (ReflectWatcher())
			{
				ShowPreviewPane();
			}
			else
			{
				PostComparator();
			}
		}

		/// <summary>
		/// Builds the open-dialog filter once and caches it in advisor; the "All files" fallback is
		/// cached as well and is never rebuilt.
		/// </summary>
		private string AddComparator()
		{
			if (!advisor.IsNullOrEmpty())
			{
				return advisor;
			}
			m_Object.FillPrintFormatsList();
			try
			{
				List<string> allFsf = new List<string>();
				List<string> allExt = new List<string>();
				foreach (FileType value in Enum.GetValues(typeof(FileType)))
				{
					// Skips the -1 enum value, archive types and formats not in
					// AvailablePrintFormats; archives get one fixed group further down.
					if ((int)value != -1 && !FilesInfo.IsArchive(value) && m_Object.AvailablePrintFormats.ContainsKey(value))
					{
						string selectedExtsList = "";
						FilesInfo.FileFormatDescription fileDescrByType = m_Object.fileInfo.GetFileDescrByType(value);
						if (fileDescrByType == null)
						{
							continue;
						}
						for (int i = 0; i < fileDescrByType.exts.Count; i++)
						{
							selectedExtsList += "*." + fileDescrByType.exts[i] + ";";
							if (m_Object.additionalExts.ContainsKey(fileDescrByType.exts[i]))
							{
								m_Object.additionalExts[fileDescrByType.exts[i]].ForEach(delegate(string s)
								{
									// Extra patterns from additionalExts are appended as-is after
									// the base pattern, so they must already carry their own
									// separators.
									selectedExtsList += s;
								});
							}
						}
						selectedExtsList = selectedExtsList.RemoveLast();
						allFsf.Add(fileDescrByType.name + " (" + selectedExtsList + ")|" + selectedExtsList + "|");
						allExt.Add(selectedExtsList + ";");
					}
				}
				allExt.Add("*.zip;*.rar;*.7z;*.tar;*.gzip;*.pst;*.ost;*.p7m;");
				allFsf.Add(Utils.Localization.T._("All Supported Archives", "") + " (*.zip;*.rar;*.7z;*.tar;*.gzip;*.pst;*.ost;*.p7m)|*.zip;*.rar;*.7z;*.tar;*.gzip;*.pst;*.ost;*.p7m|");
				// Both lists are sorted, so the groups appear alphabetically by name and the
				// combined pattern is in sorted order.
				allExt.Sort();
				string filterString = string.Concat(allExt.ToArray());
				// Removes the single trailing separator left by concatenation; otherwise the
				// dialog filter would end with an empty pattern.
				if (filterString.EndsWith(";"))
				{
					filterString = filterString.Remove(filterString.Length - 1, 1);
				}
				allFsf.Sort();
				string filterString2 = string.Concat(allFsf.ToArray());
				if (filterString2.EndsWith("|"))
				{
					filterString2 = filterString2.Remove(filterString2.Length - 1, 1);
				}
				if (!filterString.IsNullOrEmpty())
				{
					// The final filter puts "All Supported File Formats" first, followed by each
					// "Name (patterns)|patterns" pair.
					advisor = Utils.Localization.T._("All Supported File Formats", "") + " (" + filterString + ")|" + filterString + "|" + filterString2;
				}
			}
			catch (Exception ex)
			{
				// Errors are shown to the user and fall through to the "All files" fallback below.
				RichMsgBox.Show(ex.Message, "");
			}
			if (advisor.IsNullOrEmpty())
			{
				advisor = Utils.Localization.T._("All files", "") + "|*.*";
			}
			return advisor;
		}
		#endregion File List Events

		#endregion File List methods

		#region Interface events

		#region GUI elements

		#region Toolbar Buttons


		#region ToolTips
		public string AddFilesBtnText
		{
			get
			{
				// In short view the label is empty, while the tooltip properties below always
				// return the full text.
				if (IsShortView == false)
				{
					return Utils.Localization.T._("Add Documents", "ButtonText no longer than 10-15 letters");
				}
				return "";
			}
		}
		public string AddFolderBtnText
		{
			get
			{
				if (IsShortView == false)
				{
					return Utils.Localization.T._("Add Folder", "ButtonText no longer than 10-15 letters");
				}
				return "";
			}
		}

		public string SettingsBtnText
		{
			get
			{
				if (IsShortView == false)
				{
					return Utils.Localization.T._("Settings", "ButtonText no longer than 10-15 letters");
				}
				return "";
			}
		}
		#endregion Toolbar Buttons
		#region Tooltips

		public string AddFilesBtnText_ToolTip => Utils.Localization.T._("Add Documents", "ButtonText no longer than 10-15 letters");

		/// <summary>This property returns tool tip for "Add Folder" button</summary>
		public string AddFolderBtnText_ToolTip => Utils.Localization.T._("Add Folder", "ButtonText no longer than 10-15 letters");

		/// <summary>This property returns tool tip for "Settings" button</summary>
		public string SettingsBtnText_ToolTip => Utils.Localization.T._("Settings", "ButtonText no longer than 10-15 letters");

		/// <summary>This property returns tool tip for Start/Pause/Resume button</summary>
		public string StartBtnText_ToolTip
		{
			get
			{
				// While printing, the button tooltip reads "Pause", while paused it reads
				// "Resume", and in every other state it reads "Start Printing".
				if (ForgotWatcher() == StructModelVisitor.PerformModel)
				{
					return Utils.Localization.T._("Pause", "");
				}
				if (ForgotWatcher() == StructModelVisitor.AttachModel)
				{
					return Utils.Localization.T._("Resume", "");
				}
				return Utils.Localization.T._("Start Printing", "");
			}
		}

		#endregion
		#endregion Toolbar Buttons

		#region ComboBox SelectPrinter

		internal void UpdateComparator()
		{
			// Chooses the message by spooler state: a running spooler means no printers are
			// installed, while a stopped spooler needs to be started. Both cases show a message
			// box and log a warning.
			if (PrinterWrapper.IsPrinterSpoolerRunning())
			{
				string printingNotPossible = string.Format(Utils.Localization.T._("{0} is unable to find any printers.\nPlease install printer drivers and then start {0} again.", ""), "Print Conductor");

				RichMsgBox.Show(printingNotPossible, Utils.Localization.T._("Information", ""));

				((IXLogger)config).Warning(printingNotPossible);
			}
			else
			{
				string spoolerNotRunning = Utils.Localization.T._("It seems that Windows Print Spooler service is not working.\nPlease open \"Services\" window in your Windows Control Panel,\nselect \"Print Spooler\" from the list and click \"Start Service\" button.", "");

				RichMsgBox.Show(spoolerNotRunning, Utils.Localization.T._("Information", ""));

				((IXLogger)config).Warning(spoolerNotRunning);
			}
		}
		#endregion ComboBox SelectPrinter

		#region Status Bar

		#endregion Status Bar

		#region File List

		#endregion File List

		#endregion GUI elements

		#endregion Interface events
	}
}
