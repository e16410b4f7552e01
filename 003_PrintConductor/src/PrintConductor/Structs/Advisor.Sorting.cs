/*
 * Provides the main window's post-session HTML print report, restores and saves the window
 * placement and the saved file list, and drives column-header sorting of the file list view. A
 * header click enters PrintStrategy, and CollectStrategy is the same path with the direction
 * passed in. Helpers then set each header's GridViewColumnTagData direction and sort index and
 * redraw its arrow image. ReadStrategy next clears the old sort, and RemoveStrategy installs a new
 * comparer or SortDescription on the default collection view. The sort state lives in the header
 * tags and is read back through GridViewHelper. ViewStrategy freezes the visible order into
 * FileList and clears every header mark.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using System.IO;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using Microsoft.Win32;

using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Schemes;
using PrintConductor.Serialization;

using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Win32;
using Utils.Styles;
using T = Utils.Localization.T;

namespace PrintConductor.Structs
{
    /// <summary>
    /// Главное окно со списком печатаемых файлов
    /// </summary>
    public partial class Advisor : Window, INotifyPropertyChanged
    {
        #region Внутренние переменные

        /// <summary>
        /// The `as` cast yields null when IssuerStatusSchema.Current is another type, so the field
        /// initializer needs Current to already be an IssuerStatusSchema when the window is
        /// created.
        /// </summary>
        internal InstanceStrategy activation = new InstanceStrategy("Print Conductor", 11, 0,
            (IssuerStatusSchema.Current as IssuerStatusSchema)._HelperStrategy.SetupTag());

        /// <summary>
        /// Cached schema from which the constructor copies creator, broadcaster, m_Utils, m_Event,
        /// _Specification and _Token.
        /// </summary>
        internal IssuerStatusSchema m_Iterator = IssuerStatusSchema.Current as IssuerStatusSchema;

        /// <summary>
        /// Колонки списка
        /// </summary>
        Dictionary<string, Tuple<GridViewColumn, double>> m_Tag = new Dictionary<string, Tuple<GridViewColumn, double>>();

        AnnotationImporter m_Exception = AnnotationImporter.Source;

        ObservableCollection<ObjectImporter> facade = new ObservableCollection<ObjectImporter>();

        readonly Dictionary<string, byte[]> m_Page = new Dictionary<string, byte[]>();

        string m_Decorator = "";

        /// <summary>
        /// Синхронизация
        /// </summary>
        object context = new object();

        /// <summary>
        /// Selects the multi-column sort path: Ctrl+click in PrintStrategy adds columns, and
        /// RemoveStrategy sorts by all marked headers through WatcherStatus instead of by a single
        /// uid.
        /// </summary>
        bool m_Attribute = true;

        /// <summary>
        /// Starts at -1, so IsShortView is false until this becomes exactly 1.
        /// </summary>
        int error = -1;

        #endregion

        #region Инициализация

        /// <summary>
        /// Base constructor
        /// </summary>
        public Advisor()
        {
            // Runs before InitializeComponent, so the schema receives the window before its XAML
            // content is created.
            m_Iterator.ManageValue(this, default(WindowChrome_Style.WindowKind));

            // Attaches to the shared window-chrome instance, so help clicks there reach
            // LogoutWrapper in this window.
            WindowChrome_Style.Instance.OnHelpClick += LogoutWrapper;

            // The strategy references are copied once here, and the later methods use these fields
            // rather than reading m_Iterator again.
            creator = m_Iterator._InvocationStrategy;
            broadcaster = m_Iterator.taskStrategy;

            m_Utils = m_Iterator._QueueStrategy;
            m_Event = m_Iterator._InvocationStrategy.m_DefinitionStrategy;

            _Specification = m_Iterator._InvocationStrategy.m_ComparatorStrategy;
            _Token = m_Iterator._InvocationStrategy.initializerStrategy;

            // SelectPrinters_cdp and the other named elements exist only after this call, so the
            // picker lookup must follow it.
            InitializeComponent();

            // If the dialog is not a SublistSelection_PickerControl, the cast gives null and the
            // placeholder text is skipped.
            SublistSelection_PickerControl picker = SelectPrinters_cdp.Dialog as SublistSelection_PickerControl;
            if (picker != null)
            {
                picker.Placeholder_Text = T._("Please add at least two printers to this list for \"Printer load balancing\" feature");
            }

            // 1 << 6 is 64, so each minimum shrinks by 64 units from the XAML value; for example,
            // 600 becomes 536.
            MinWidth -= (1 << 6);
            MinHeight -= (1 << 6);
        }

        public bool IsShortView
        {
            get
            {
                return error == 1;
            }
        }
#endregion

		#region Подготовка отчета о печати

		/// <summary>
		/// Подготовка и печать отчета
		/// </summary>
		/// <param name="v"> список документов</param>
		/// <returns>Операция выполнена</returns>
		private RC RateStrategy(List<TaskProcessor.Communicator.StatisticPrnItem> v)
		{
			// Raised before any early return, so the status binding refreshes even when no report
			// is printed.
			OnPropertyChanged("SBInfo_Status");

			string tpath;

			//Получаем шаблон заголовка и вставляем в него необходимую информацию
			if (m_Event.paramStrategy)
			{
				// Система уже помогла напечатать {0} файлов
				tpath = "PrintConductor.Resources.PageTemplates.reportpage_free_template.html";
			}
			else
			{
				// Only the second template branch honours PrintReportPage; when paramStrategy is
				// set, the report is printed regardless of it.
				if (!m_Event.PrintReportPage)
					return RC.Good;

				tpath = "PrintConductor.Resources.PageTemplates.reportpage_commerc_template.html";
			}

			IniFile opts = null;
			// Starting from NoData means that an exception leaves result not Good, so the report
			// entry appended to v is removed after the try block.
			RC result = RC.NoData;

			try
			{
				string template = Func.GetResourceDataAsString(tpath);

				// A missing embedded resource is logged and reported as CantCreateTemporFile; v
				// has not been extended yet at this point.
				if (template.IsNullOrEmpty())
				{
					m_Utils.Error($"Can't extract resource {tpath}");
					return RC.CantCreateTemporFile;
				}

				RecordStatus authInfo = new RecordStatus();
				// The localized sentence is filled with the name and numbers given here, plus the
				// lifetime printed-document count held in creator._ValueImporter.
				authInfo.CustomizeAuthentication(string.Format(T._("{0} {1}.{2} has already helped you print {3} documents in total since you installed it. We at {4} hope that it saves your time and makes your life a bit easier."),
					"Print Conductor", 11, 0, creator._ValueImporter, "zenbeZo SIA"));

				// Resets the row buffer; each later row is added by reading WriteAuthentication
				// and writing back the concatenation.
				authInfo.OrderAuthentication("");

				// Корректируем информацию о печати в шаблоне
				string path = LongPath.Combine(m_Event.TempFolderPath, "report.html");

				// The report counts itself as one LogicalPrinter document of one page, so it
				// appears in the per-type rows and in the totals.
				v.Add(new TaskProcessor.Communicator.StatisticPrnItem()
				{
					filepath = path,
					srcf = FileType.LogicalPrinter,
					printedPages = 1,
				});

				// Перечисляем все типы печатаемых файлов и собираем кол-во документов и страниц
				Dictionary<FileType, Tuple<int, int>> items = new Dictionary<FileType, Tuple<int, int>>();
				// Groups by file type: each entry adds one document and its page count. For
				// example, PDFs of 3 and 5 pages plus the report give PDF (2, 8) and
				// LogicalPrinter (1, 1).
				foreach (var file in v)
				{
					int docsCount = 1;
					int pagesCount = file.printedPages;

					if (items.ContainsKey(file.srcf))
					{
						docsCount += items[file.srcf].Item1;
						pagesCount += items[file.srcf].Item2;
					}

					items[file.srcf] = new Tuple<int, int>(docsCount, pagesCount);
				}

				// Вставляем в шаблон документы и страницы

				int docsTotal = 0;
				int pagesTotal = 0;

				int row = 0;
				foreach (var value in items)
				{
					// Only the first 32 types get a row and the 33rd gets an ellipsis row; types
					// past that still add to the totals below.
					if (row < 32)
					{
						// An unknown type description yields null, which shows as "?" in the name
						// cell.
						var uti = m_Event.fileInfo.GetFileDescrByType(value.Key);
						authInfo.OrderAuthentication(authInfo.WriteAuthentication() +
							string.Format("<tr><td>{0}</td><td align=\"right\">{1} ({2})</td></tr>", uti?.name ?? "?", value.Value.Item1, ComputeImporter(value.Value.Item2)));
					}
					else if (row == 32)
					{
						authInfo.OrderAuthentication(authInfo.WriteAuthentication() + "<tr><td>...</td><td align=\"right\"></td></tr>");
					}

					docsTotal += value.Value.Item1;
					pagesTotal += value.Value.Item2;
					row++;
				}

				// The report itself counts as one document, so the totals row needs at least one
				// other printed document. With the example above, docsTotal is 3 and pagesTotal is
				// 9.
				if (docsTotal > 1)
				{
					authInfo.OrderAuthentication(authInfo.WriteAuthentication() + "<tr><td>&nbsp;</td><td align=\"right\"> </td></tr>");

					authInfo.OrderAuthentication(authInfo.WriteAuthentication() +
						"<tr><td>" + T._("Total documents printed in current session:") + "</td><td align=\"right\">" +
						string.Format("{0} ({1})", docsTotal, ComputeImporter(pagesTotal)) +
						"</td></tr>");
				}

				// Substitutes the collected header and rows into the template; an empty expansion
				// aborts before any file is written.
				template = authInfo.Expand(template, null);

				if (template.IsNullOrEmpty())
					return RC.CantCreateTemporFile;

				// Записываем файл для печати
				LongFile.WriteAllText(path, template, Encoding.UTF8);

				// opts is what the finally block passes to RestoreSettings, so settings are
				// restored only once this call has returned non-null.
				opts = m_Event.SetSettingsForReportPage();
				var printParams = new TaskProcessor.Communicator.Printer.PrintFileParam()
				{
					additionalIni = new IniFile(),
				};

				// These flags go into a separate IniFile attached to this one print call, which
				// marks it as the additional report page.
				printParams.additionalIni.SetBool("Query", "ThisIsAdditionalPage", true);
				printParams.additionalIni.SetBool("Query", "DisableAdditionalExts", true);

				// Margins of 10 on every side are written into the HTML.Page section of the same
				// per-call IniFile.
				TaskProcessor.Communicator.Tp_Margins printMarginsParam = new TaskProcessor.Communicator.Tp_Margins()
				{
					left = 10,
					top = 10,
					right = 10,
					bottom = 10,
				};
				printMarginsParam.Set(printParams.additionalIni, "LoadingSettings", "HTML.Page");

				result = m_Event.PrintFile(new FileSource(path), printParams);
			}
			catch (Exception ex)
			{
				// The exception is only logged, and result keeps its earlier value, which is
				// NoData unless PrintFile had already returned.
				m_Utils.Error(ex.ToString());
			}
			finally
			{
				if (opts != null)
				{
					// Restoring also sets refreshExecutorSettings and calls PatchWrapper, so the
					// normal settings are applied again after the report job.
					m_Event.RestoreSettings(opts);
					m_Event.refreshExecutorSettings = true;
					PatchWrapper();
				}
			}

			// Если ничего не получилось, то удаляем последний элемент (т.е. стартовый документ со статистикой 1 документ)
			if (result != RC.Good)
				v.RemoveAt(v.Count - 1);

			// When printing failed or threw, the report entry appended earlier has just been
			// removed from v, so the caller's statistics exclude it.
			return result;
		}

		#endregion

		#region Окно

		/// <summary>
		/// Формируем заголовок формы и позиционируем окно по центру экрана
		/// </summary>
		public void ResolveStrategy()
		{
			// SetupMapping runs first; if ValidateMapping throws on the saved layout, it is
			// retried with creator.m_RulesStrategy.
			SetupMapping();

			try
			{
				ValidateMapping(m_Iterator._InvocationStrategy.m_ContainerStrategy);
			}
			catch
			{
				ValidateMapping(creator.m_RulesStrategy);
			}

			// The four values share one key and are read by index 0 to 3 as left, top, width and
			// height, with defaults 1060, 700, 200 and 200.
			double x = (double)broadcaster.GetFloat("Interface", "MainWindow", 1060, 0);
			double y = (double)broadcaster.GetFloat("Interface", "MainWindow", 700, 1);
			double w = (double)broadcaster.GetFloat("Interface", "MainWindow", 200, 2);
			double h = (double)broadcaster.GetFloat("Interface", "MainWindow", 200, 3);

			// A maximized saved state ignores the saved position and centers the window at the
			// saved size.
			if (m_Iterator._InvocationStrategy.m_ExceptionImporter == ShowState.Maximized)
				this.CenterWindow(w, h); // Центрирование окна по середине экрана
			else
			{
				// Stays true when the saved top-left point lies on no monitor, which sends the
				// window to the centering branch.
				bool mmr = true;

				if (MonitorInfo.MultiMonitorSupport)
				{
					foreach (MonitorInfo mi in MonitorInfo.AllMonitors)
					{
						System.Drawing.Rectangle r = mi.GetBoundsDIP();

						// Only the top-left corner is tested, with edges inclusive and in
						// device-independent units from GetBoundsDIP.
						if (x >= r.Left && x <= r.Right && y >= r.Top && y <= r.Bottom)
						{
							// См. : HS#127
							mmr = false;
							break;
						}
					}
				}
				else
				{
					// Without multi-monitor support, the point must fall inside the primary
					// screen; for example, x = -5 gives mmr = true.
					mmr = (x < 0 || x >= SystemParameters.PrimaryScreenWidth || y < 0 || y >= SystemParameters.PrimaryScreenHeight);
				}

				if (mmr)
				{
					// На этом (втором) мониторе окна точно не было, разворачиваем его и центрируем

					this.CenterWindow(w, h); // Центрирование окна по середине экрана
				}
				else
				{
					// На этом там уже было - восстанавливаем как было

					Left = x;
					// The saved geometry is restored as stored, with no check that the size fits
					// the monitor.
					Top = y;
					Width = w;
					Height = h;
				}
			}
		}
		#endregion

		#region Очередь
		/// <summary>
		/// Загружаем сохраненный список файлов
		/// </summary>
		public void RegisterStrategy()
		{
			// The list is reloaded only when workerStrategy is set, from last.flist in the
			// configuration folder; the loaded count in mcnt is discarded.
			if (creator.workerStrategy)
			{
				// Загружаем сохраненный список документов
				string filepath = broadcaster.FolderPath + "\\last.flist";
				if (filepath.FileExists())
				{
					int mcnt;
					ConnectWrapper(filepath, false, out mcnt);
				}
			}
		}
		#endregion

		#region Завершение
		/// <summary>
		/// Сохранение документов в конфигурации
		/// </summary>
		public void SearchStrategy()
		{
			// Under the same flag as RegisterStrategy, a non-empty list is saved, and an empty one
			// deletes the file so the next start does not reload a stale list.
			if (creator.workerStrategy)
			{
				var filepath = broadcaster.FolderPath + "\\last.flist";
				if (FileList.Count > 0)
					VerifyWrapper(filepath);
				else
					filepath.DeleteFile();
			}

			// Stores the current layout into m_ContainerStrategy, which ResolveStrategy validates
			// on the next start, and then Save persists the configuration.
			creator.m_ContainerStrategy = InstantiateMapping();
			broadcaster.Save();
		}

		#endregion

		#region Управление сортировкой заголовков и списком
		/// <summary>
		/// Сортировка заголовков
		/// </summary>
		/// <param name="column"></param>
		private void CollectStrategy(GridViewColumnHeader reference, bool isattr, bool isproc)
		{
			// Only Normal headers are handled, so padding and floating headers are ignored.
			if (reference.Role == GridViewColumnHeaderRole.Normal)
			{
				GridViewColumnTagData tag = reference.Tag as GridViewColumnTagData;

				if (tag != null)
				{
					List<GridViewColumnHeader> allLastSortedColumnHeaders = GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

					if (!allLastSortedColumnHeaders.IsNullOrEmpty())
					{
						int index = allLastSortedColumnHeaders.IndexOf(reference);

						// An already sorted column keeps its place. When isproc is false, its
						// direction is toggled from the tag instead of taken from isattr. The
						// label is 0 when it is the only sorted column, otherwise index + 1, so
						// index 1 of 3 shows as 2.
						if (index != -1)
						{
							if(!isproc)
								isattr = !(tag.Direction == ListSortDirection.Ascending);

							CheckStrategy(reference, allLastSortedColumnHeaders.Count == 1 ? 0 : index + 1, isattr);
						}
						else
						{
							// An unsorted column is appended as the next sort key after the
							// existing ones.
							CreateStrategy(allLastSortedColumnHeaders, reference, isattr);
						}
					}
					else
					{
						// With nothing sorted, the column becomes the sole primary key.
						InterruptStrategy(reference, isattr);
					}

					// Обновляем список печати
					ReadStrategy();

					// The headers are updated first and the old sort is cleared next, so
					// RemoveStrategy builds its comparer from the new tag state.
					RemoveStrategy(tag.Uid, isattr);
				}
			}
		}

		/// <summary>
		/// Нажатие кнопки мыши на заголовке
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void PrintStrategy(object sender, RoutedEventArgs e)
		{
			// Clicks arrive routed from inside the list, so the header is taken from
			// OriginalSource; other sources are ignored.
			GridViewColumnHeader column = (e.OriginalSource as GridViewColumnHeader);

			if (column != null && column.Role == GridViewColumnHeaderRole.Normal)
			{
				GridViewColumnTagData tag = column.Tag as GridViewColumnTagData;

				if (tag == null)
					return;

				// The "#" column never sorts: it reverses the current order and clears every sort
				// mark, because a null result cancels all headers.
				if (tag.Uid == "#")
				{
					InvokeStrategy();
					StopStrategy(null, null);
					return;
				}

				List<GridViewColumnHeader> allLastSortedColumnHeaders = GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);
				bool sortAsc = true;
				bool doSort = true;

				// Modifiers must equal Control exactly, so Ctrl+Shift takes the plain-click
				// branch.
				if (m_Attribute && Keyboard.Modifiers == ModifierKeys.Control)
				{
					if (!allLastSortedColumnHeaders.IsNullOrEmpty())
					{
						int index = allLastSortedColumnHeaders.IndexOf(column);

						if (index != -1)
						{
							sortAsc = !(tag.Direction == ListSortDirection.Ascending);

							CheckStrategy(column, allLastSortedColumnHeaders.Count == 1 ? 0 : index + 1, sortAsc);
						}
						else
						{
							CreateStrategy(allLastSortedColumnHeaders, column, sortAsc);
						}
					}
					else
					{
						// With no sorted headers, CreateStrategy gives this column sortIndex 1 and
						// arrow label 0.
						CreateStrategy(allLastSortedColumnHeaders, column, sortAsc);
					}
				}
				else
				{
					// A plain click resets every other sorted header; clicking the current sort
					// column flips it, so an ascending column becomes descending.
					if (!allLastSortedColumnHeaders.IsNullOrEmpty())
					{
						if (allLastSortedColumnHeaders.Contains(column))
						{
							if (tag.Direction == ListSortDirection.Ascending)
								sortAsc = false;
							else
								sortAsc = true;

							StopStrategy(allLastSortedColumnHeaders, column);
						}
						else
						{
							StopStrategy(allLastSortedColumnHeaders, null);
						}
					}

					// Makes the clicked column the only primary key; a column not sorted before
					// starts ascending.
					InterruptStrategy(column, sortAsc);
				}

				// Обновляем список печати
				ReadStrategy();

				RemoveStrategy(tag.Uid, sortAsc);
			}
		}

		/// <summary>
		/// Сбрасывает все столбцы, кроме выделенного
		/// </summary>
		/// <param name="result">Выделенный столбец</param>
		private void StopStrategy(List<GridViewColumnHeader> headers, GridViewColumnHeader result)
		{
			// A null list is fetched from the view, so callers can pass null to reset everything.
			if (headers == null)
				headers = GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

			foreach (var column in headers)
			{
				// Headers are compared by reference; a null result matches none, so all headers
				// are cancelled.
				if (column != result)
					CancelStrategy(column);
			}
		}

		/// <summary>
		/// Сбрасывает указанный столбец
		/// </summary>
		/// <param name="column"></param>
		private void CancelStrategy(GridViewColumnHeader res)
		{
			// Without an element named "Arrow" in the header template, nothing changes, including
			// the tag.
			Image arrow = res.Template.FindName("Arrow", res) as Image;

			if (arrow != null)
			{
				GridViewColumnTagData tag = res.Tag as GridViewColumnTagData;

				if (tag != null)
				{
					// A null direction and index 0 mark the header as unsorted.
					tag.Direction = null;
					tag.sortIndex = 0;

					arrow.Visibility = Visibility.Hidden;
				}
			}
		}

		/// <summary>
		/// Отмечает указанный столбец
		/// </summary>
		/// <param name="column"></param>
		private void CheckStrategy(GridViewColumnHeader init, int sizecounter, bool excludetemp)
		{
			Image arrow = init.Template.FindName("Arrow", init) as Image;

			if (arrow != null)
			{
				GridViewColumnTagData tag = init.Tag as GridViewColumnTagData;

				if (tag != null)
				{
					// sortIndex is left unchanged; only the direction and the arrow image are
					// updated.
					tag.Direction = excludetemp ? ListSortDirection.Ascending : ListSortDirection.Descending;

					LogoutStrategy(arrow, sizecounter, excludetemp);

					arrow.Visibility = Visibility.Visible;
				}
			}
		}

		/// <summary>
		/// Добавляем последнюю колонку с завершающим приоритетом
		/// </summary>
		/// <param name="var"></param>
		/// <param name="column"></param>
		/// <param name="last"></param>
		private void CreateStrategy(List<GridViewColumnHeader> setup, GridViewColumnHeader reg, bool countcontrol)
		{
			// last is the number of columns sorted before this one; a null list counts as 0.
			int last = setup?.Count ?? 0;

			// When a second column is added, the first arrow is redrawn with label 1 instead of
			// the 0 used while it was the only sorted column.
			if (last == 1)
			{
				// Запоминаем первый тэг и его направление сортировки
				Image arrowFirst = setup[0].Template.FindName("Arrow", setup[0]) as Image;

				if (arrowFirst != null)
				{
					GridViewColumnTagData tagLead = setup[0].Tag as GridViewColumnTagData;

					if (tagLead != null)
					{
						LogoutStrategy(arrowFirst, last, tagLead.Direction == ListSortDirection.Ascending);
					}
				}
			}

			Image arrow = reg.Template.FindName("Arrow", reg) as Image;

			if (arrow != null)
			{
				GridViewColumnTagData tag = reg.Tag as GridViewColumnTagData;

				if (tag != null)
				{
					// The new column gets the next index; with two columns sorted it gets
					// sortIndex 3 and label 3, and with none it gets sortIndex 1 and label 0.
					last++;
					tag.sortIndex = last;
					tag.Direction = countcontrol ? ListSortDirection.Ascending : ListSortDirection.Descending;

					LogoutStrategy(arrow, last == 1 ? 0 : last, countcontrol);

					arrow.Visibility = Visibility.Visible;
				}
			}
		}

		/// <summary>
		/// Обновляем стрелку с кол-вом
		/// </summary>
		/// <param name="res"></param>
		/// <param name="flagsb"></param>
		/// <param name="ishelper"></param>
		private static void LogoutStrategy(Image res, int flagsb, bool ishelper)
		{
			double width;
			double height;

			// The helper returns the image together with its size, and the Image element is sized
			// to match so the number is not scaled.
			res.Source = GridViewHelper.GetUpDownArrowWithSortColumnNumber(ishelper,
				flagsb, out width, out height);
			res.Width = width;
			res.Height = height;
		}

		/// <summary>
		/// Делаем колонку первичной
		/// </summary>
		/// <param name="column"></param>
		/// <param name="v"></param>
		private void InterruptStrategy(GridViewColumnHeader item, bool requirescfg)
		{
			Image arrow = item.Template.FindName("Arrow", item) as Image;

			if (arrow != null)
			{
				GridViewColumnTagData tag = item.Tag as GridViewColumnTagData;

				if (tag != null)
				{
					tag.Direction = requirescfg ? ListSortDirection.Ascending : ListSortDirection.Descending;
					// Other headers are not reset here: PrintStrategy calls StopStrategy first,
					// and CollectStrategy reaches this only when nothing is sorted.
					tag.sortIndex = 1;

					LogoutStrategy(arrow, 0, requirescfg);

					arrow.Visibility = Visibility.Visible;
				}
			}
		}
		#endregion

		#region Управление списком документов

		/// <summary>
		/// Сбрасываем сортировку списка
		/// </summary>
		private void ReadStrategy()
		{
			// Both sort mechanisms used by RemoveStrategy are cleared, so the next sort starts
			// from the unsorted order.
			FileList_view.Items.SortDescriptions.Clear();

			ListCollectionView lcv = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;

			if (lcv != null && lcv.CustomSort != null)
				lcv.CustomSort = null;
		}

		/// <summary>
		/// Переворачиваем порядок файлов в списке
		/// </summary>
		private void InvokeStrategy()
		{
			ReadStrategy();

			// Each step moves the last item to position i. For [A, B, C], i = 0 gives [C, A, B], i
			// = 1 gives [C, B, A], and i = 2 leaves it unchanged.
			for (int i = 0; i < FileList.Count; i++)
				FileList.Move(FileList.Count - 1, i);

			// Refresh makes the view show the reordered collection.
			FileList_view.Items.Refresh();
		}

		/// <summary>
		/// Закрепляем текущий отсортированный порядок в списке и сбрасываем сортировку
		/// </summary>
		internal void ViewStrategy()
		{
			// A null header list returns early; an empty list still rebuilds FileList in view
			// order.
			List<GridViewColumnHeader> allLastSortedColumnHeaders = GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

			if (allLastSortedColumnHeaders == null)
				return;

			// The new collection uses a fresh InterpreterStrategy and takes UniqueContent from the
			// old one, so the same uniqueness setting applies.
			var tempList = new ObservableUniqueCollection<VisitorWrapper>(new InterpreterStrategy())
			{
				UniqueContent = FileList.UniqueContent
			};

			// Items is enumerated in the current sorted view order, and that order becomes the
			// collection order.
			foreach (object file in FileList_view.Items)
				tempList.Add(file as VisitorWrapper);

			foreach (GridViewColumnHeader column in allLastSortedColumnHeaders)
			{
				CancelStrategy(column);
			}

			ReadStrategy();

			// The binding is detached before the old collection is emptied, so the view is not
			// bound to it while items are removed.
			FileList_view.DataContext = null;

			FileList.Clear();
			// Any other holder of the old collection keeps an empty list, because it was cleared
			// before replacement.
			FileList = tempList;
			FileList_view.DataContext = FileList;
			FileList_view.ItemsSource = FileList;
		}

		/// <summary>
		/// Отсортирован ли список
		/// </summary>
		private bool SelectStrategy()
		{
			return GridViewHelper.IsListSorted(FileList_view.View as GridView, null);
		}
		#endregion

		#region Работа с колонками

		/// <summary>
		/// Применяет сортировку по колонке
		/// </summary>
		/// <param name="uid"></param>
		/// <param name="isAscending"></param>
		private void RemoveStrategy(string uid, bool ismap)
		{
			ListSortDirection dir;

			// In multi-column mode, uid and ismap are ignored and WatcherStatus orders by all
			// marked headers.
			if (m_Attribute)
			{
				ListCollectionView lcv = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;

				if (lcv != null)
				{
					List<GridViewColumnHeader> allLastSortedColumnHeaders = GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

					lcv.CustomSort = new WatcherStatus(allLastSortedColumnHeaders);
				}

				return;
			}

			dir = ismap ? ListSortDirection.Ascending : ListSortDirection.Descending;

			// Listed uids and the CustomText(n) and CustomInfo(n) forms sort through ItemStatus.
			// Other uids, such as Type, PagesCollage and PrinterProfile, fall to a SortDescription
			// on the property of that name.
			switch (uid)
			{
				case "Name":
				case "Path":
				case "MailDeliveryTime":
				case "Pages":
				case "PaperSize":
				case "PaperSource":
				case "Orientation":
				case "Duplex":
				case "Color":
				case "PageRange":
				case "ScaleMode":
				case "Copies":
				case "CustomText":
				case "Size":
				case "Attachments":
				case "Date":
				case "Status":
					ListCollectionView lcv = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
					if (lcv != null)
						lcv.CustomSort = new ItemStatus(uid, dir);
					break;
				default:
					if (uid != null && (uid.StartsWith("CustomText(") || uid.StartsWith("CustomInfo(")))
					{
						ListCollectionView lcv2 = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
						if (lcv2 != null)
							lcv2.CustomSort = new ItemStatus(uid, dir);
					}
					else
						FileList_view.Items.SortDescriptions.Add(new SortDescription(uid, dir));

					break;
			}
		}

		/// <summary>
		/// Сравнение двух записей для отображения в виде таблицы
		/// </summary>
		/// <param name="id"></param>
		/// <param name="wrapper"></param>
		/// <param name="printFile"></param>
		/// <returns></returns>
		private static int AddStrategy(string setup, VisitorWrapper reg, VisitorWrapper c, bool isspec2)
		{
			// Unknown keys leave res at 0, so such rows compare equal.
			int res = 0;

			switch (setup)
			{
				case "Name":
					// StrCmpLogicalW compares digit runs numerically, so "file2" sorts before
					// "file10".
					res = NativeMethods.StrCmpLogicalW(reg.Name, c.Name);
					break;
				case "Path":
					res = NativeMethods.StrCmpLogicalW(reg.Path, c.Path);
					// Equal paths are tie-broken by name only when isspec2 is set.
					if (res == 0 && isspec2)
						res = NativeMethods.StrCmpLogicalW(reg.Name, c.Name);
					break;
				case "Size":
					{
						// The difference is taken in long and reduced to -1, 0 or 1, so the result
						// fits in the int return value.
						long s = reg.paramsWrapper - c.paramsWrapper;
						res = (s < 0) ? -1 : ((s != 0) ? 1 : 0);
						break;
					}
				case "Type":
					res = string.Compare(reg.Type, c.Type, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "Date":
					res = DateTime.Compare(reg.Date, c.Date);
					break;
				case "Status":
					// Integer keys return the raw difference rather than -1, 0 or 1; only the sign
					// matters to callers.
					res = reg.m_WrapperStrategy - c.m_WrapperStrategy;
					break;
				case "Pages":
					res = reg.consumerWrapper - c.consumerWrapper;
					break;
				case "PaperSize":
					res = string.Compare(reg.ItemPaperSize_Display, c.ItemPaperSize_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "PaperSource":
					res = string.Compare(reg.ItemPaperSource_Display, c.ItemPaperSource_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "Orientation":
					res = string.Compare(reg.ItemOrientation_Display, c.ItemOrientation_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "Duplex":
					res = string.Compare(reg.ItemDuplexMode_Display, c.ItemDuplexMode_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "Color":
					res = string.Compare(reg.ItemColorMode_Display, c.ItemColorMode_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "PageRange":
					res = string.Compare(reg.MapReg(), c.MapReg(), StringComparison.InvariantCultureIgnoreCase);
					break;
				case "ScaleMode":
					res = string.Compare(reg.ItemScaleMode_Display, c.ItemScaleMode_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "Copies":
					res = reg.VerifyReg() - c.VerifyReg();
					break;
				case "CustomText":
					// Unlike the other text columns, this comparison is culture-sensitive and
					// case-sensitive.
					res = string.Compare(reg.ItemCustomText, c.ItemCustomText);
					break;
				case "Attachments":
					res = reg.m_SchemaWrapper - c.m_SchemaWrapper;
					break;
				case "PagesCollage":
					res = string.Compare(reg.PagesCollage_Display, c.PagesCollage_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "PrinterProfile":
					res = string.Compare(reg.PrinterProfile_Display, c.PrinterProfile_Display, StringComparison.InvariantCultureIgnoreCase);
					break;
				case "MailDeliveryTime":
					res = DateTime.Compare(reg.m_MapperWrapper, c.m_MapperWrapper);
					break;
				default:
					// For "CustomText(3)", trimming leaves "3", which parses to 3; text that does
					// not parse, such as "CustomText(abc)", leaves res at 0.
					int paramsWrapper, assemblyName;

					if (setup != null)
					{
						if (setup.StartsWith("CustomText("))
						{
							if (int.TryParse(setup.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase).
								TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out paramsWrapper))
							{
								res = string.Compare(reg.PostSingleton(paramsWrapper), c.PostSingleton(paramsWrapper));
							}
						}
						else if (setup.StartsWith("CustomInfo("))
						{
							if (int.TryParse(setup.TrimStart("CustomInfo(", true, StringComparison.OrdinalIgnoreCase).
								TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out assemblyName))
							{
								res = string.Compare(reg.StartSingleton(assemblyName), c.StartSingleton(assemblyName));
							}
						}
					}

					break;
			}

			return res;
		}
#endregion
	}
}
