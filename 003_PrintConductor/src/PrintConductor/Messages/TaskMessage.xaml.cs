/*
 * Code-behind for a window that lists files. It saves and reapplies the file-list column layout
 * and reports which numbered custom columns are shown. It builds cover pages from configured or
 * built-in templates, either HTML or ini-style `.cover` files, and expands macros in them. It
 * counts the pages of a cover page and prints a folder copies slip, swapping printer settings
 * during the print. Handlers build header and item context menus, hand unchecked custom-column
 * entries to their handlers, open a debug console and open list items, extracting archived ones to
 * the temp folder first.
 */
using Microsoft.Win32;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Thread = System.Threading.Thread;

namespace PrintConductor.Messages
{
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
		/// <summary>
		/// Snapshots every grid column into m_Facade.m_ProducerComparator, recording uid, width
		/// from ChangeThread(column, 100), an ascending flag and the sort index, in current display
		/// order.
		/// </summary>
		private void MapThread(object sender, RoutedEventArgs e)
		{
			// A new list replaces any previously saved layout instead of appending to it.
			m_Facade.m_ProducerComparator = new List<Common.FileListColumn>();
			foreach (var column in (FileList_view.View as GridView).Columns)
			{
				// The cast requires every header to be a GridViewColumnHeader whose Tag is
				// GridViewColumnTagData; any other header throws InvalidCastException.
				var tag = (GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag;
				m_Facade.m_ProducerComparator.Add(new Common.FileListColumn
				{
					_Comparator             = true,
					m_Watcher  = tag.Uid,
					_Exception = ChangeThread(column, 100),
					_Algo           = tag.Direction == ListSortDirection.Ascending  &&  tag.Direction != null,
					utils = tag.sortIndex
				});
			}
			// Raised after the list is stored so that bindings re-read the new state.
			OnPropertyChanged(nameof(IsLoadCustomColumnConfigurationEnabled));
		}

		private void LogoutThread(object sender, RoutedEventArgs e)
		{
			// Reapplies the layout most recently stored by MapThread.
			InitThread(m_Facade.m_ProducerComparator);
		}

		private void GetThread(object sender, RoutedEventArgs e)
		{
			List<Common.FileListColumn> initial = null;
			// Passes a null list to InitThread, the same entry point that reapplies the saved
			// layout.
			InitThread(initial);
		}

		/// <summary>
		/// Returns the distinct numbers n of columns whose uid has the form CustomText(n), in
		/// ascending order, or null rather than an empty list when none match; for uids
		/// CustomText(3), Name, CustomText(1), CustomText(3) the result is [1, 3].
		/// </summary>
		internal List<int> ConnectThread()
		{
			List<int> columns = null;
			foreach (var column in (FileList_view.View as GridView).Columns)
			{
				var tag = ((GridViewColumnHeader)column.Header).Tag as GridViewColumnTagData;
				// StartsWith is case-sensitive while the trims ignore case, and a uid whose inner
				// text is not an integer is skipped.
				if (tag != null  &&  tag.Uid.StartsWith("CustomText(")  &&  int.TryParse(tag.Uid.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out int cn))
				{
					if (columns == null)
						columns = new List<int>();
					columns.Add(cn);
				}
			}
			if (columns != null)
			{
				// Duplicates are removed before sorting.
				columns = columns.Distinct().ToList();
				columns.Sort();
			}
			return columns;
		}

		/// <summary>
		/// Scans the columns in display order and returns null when no column has the uid
		/// CustomText(columnNumber).
		/// </summary>
		internal Common.FileListColumn ExcludeThread(int columnNumber)
		{
			foreach (var column in (FileList_view.View as GridView).Columns)
			{
				var tag = ((GridViewColumnHeader)column.Header).Tag as GridViewColumnTagData;
				// The first column whose uid parses to the requested number wins; a column whose
				// tag data is not a Common.FileListColumn yields null just like no match.
				if (tag != null  &&  tag.Uid.StartsWith("CustomText(")  &&  int.TryParse(tag.Uid.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out int cn)  &&  columnNumber == cn)
					return tag.data as Common.FileListColumn; 
			}
			return null;
		}

		/// <summary>
		/// Works like ConnectThread but matches the CustomInfo(n) prefix; it also returns null when
		/// nothing matches.
		/// </summary>
		internal List<int> MoveThread()
		{
			List<int> columns = null;
			foreach (var column in (FileList_view.View as GridView).Columns)
			{
				var tag = ((GridViewColumnHeader)column.Header).Tag as GridViewColumnTagData;
				if (tag != null  &&  tag.Uid.StartsWith("CustomInfo(")  &&  int.TryParse(tag.Uid.TrimStart("CustomInfo(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out int cn))
				{
					if (columns == null)
						columns = new List<int>();
					columns.Add(cn);
				}
			}
			if (columns != null)
			{
				columns = columns.Distinct().ToList();
				columns.Sort();
			}
			return columns;
		}

		/// <summary>
		/// Writes the requested cover page to a temp file, counts its pages and fills role, then
		/// deletes the file. An exception is logged and the method returns whatever result was held
		/// before the throw.
		/// </summary>
		internal Utils.RC RunThread(CoverPageType asset, bool verifycol, out Context role)
		{
			// role is created first so the out parameter is set on every return path, including
			// early failures.
			role = new Context();
			string fileName = null;
			// Starts as a failure so that an exception before any step returns a failure.
			var xcContext = RC.Fail(RC.UNKNOWN);
			try
			{
				/* Get template */
				if ((xcContext = ViewThread(asset, out var template)) != RC.OK)
					return xcContext;
				/* Get template type */
				if (template.TrimStart('\uFEFF').StartsWith("[", StringComparison.Ordinal))
				{
					/* Convert */
					fileName = LongPath.Combine(m_Object.TempFolderPath, Printer.MakeCoverFilename("NAME", asset, "pdf"));
					// The template starts with '[' once a leading BOM is removed, so it is treated
					// as ini-style. The bytes of Const.BlankA4_PDF are written out and then
					// converted with the ini as extra settings.
					LongFile.WriteAllBytes(fileName, Const.BlankA4_PDF);
					var ini = IniFile.FromString(template);
					// Only the sections other than General reach ConvertFile.
					ini.RemoveSection("General");
					xcContext = m_Object.ConvertFile(new FileSource(fileName), m_Object.TempFolderPath, FileType.PDF, out var resultIni, ini);
					if (xcContext != RC.OK)
						return xcContext;
					// ConvertFile reports its output path under Result/F_0, and that file is
					// renamed over fileName so that page counting and cleanup use the converted
					// result.
					if (!resultIni.GetString("Result", "F_0").RenameFile(fileName, ExistingFileMode.OverwriteSilently))
						return RC.Fail(RC.FILE_NOT_SAVED);
					role._Role = FileType.PDF;
				}
				else
				{
					/* Create */
					fileName = LongPath.Combine(m_Object.TempFolderPath, Printer.MakeCoverFilename("NAME", asset, "html"));
					// Otherwise the template is HTML text and is written as UTF-8.
					LongFile.WriteAllText(fileName, template, Encoding.UTF8);
					role._Role = FileType.HTML;
				}
				// When verifycol is set, colour and black-and-white counts fill record, _Helper
				// and m_Instance; otherwise only record is set.
				if (verifycol)
					xcContext = m_Object.GetColorBWPagesCount(fileName, null, out role.@record, out role._Helper, out role.m_Instance, m_Facade._DatabaseComparator, m_Object.srcPwd);
				else
					xcContext = m_Object.GetPagesCount(fileName, null, out role.@record, m_Facade._DatabaseComparator, m_Facade.m_ClientComparator, m_Object.srcPwd);
				// Only the file name is kept because the file itself is deleted in finally.
				role.state = LongPath.GetFileName(fileName);
			}
			catch (Exception e) 
			{
				config.Error(e.ToString());
			}
			finally
			{
				// Runs on success, early return and exception alike.
				fileName.DeleteFile();
			}
			return xcContext;
		}

		/// <summary>
		/// Gets the template from RestartThread. A leading '*' marks the rest of the string as a
		/// file path whose contents replace cont. For example, "*C:\t\a.cover" reads C:\t\a.cover
		/// as UTF-16 (Encoding.Unicode), while other extensions use ReadAllText's default encoding.
		/// </summary>
		private RC ViewThread(CoverPageType last, out string cont)
		{
			var context = RestartThread(last, out cont);
			if (context != RC.OK)
				return context;

			/* If the returned value is the page content, return now */
			if (!cont.StartsWith('*'))
				return RC.OK;

			/* The cover page template string indicates that a file must be used as source for the cover page */
			/* The string is the full path to the file after removing the first {'*'} char */
			try
			{
				string src = cont.Substring(1);
				if (src.GetExtLower() == "cover")
					cont = LongFile.ReadAllText(src, Encoding.Unicode);
				else 
					cont = LongFile.ReadAllText(src);
				// An empty file counts as a failure, just like one that cannot be read.
				if (cont.IsNullOrEmpty())
				{
					config.Error($"Can't load file {src} or file is empty");
					return RC.Fail(RC.CANT_EXEC_SCRIPT);
				}
				context = RC.OK;
			}
			catch (Exception e)
			{
				config.Error("Error loading Cover page\n" + e.Message + "\n");
				context = RC.Fail(RC.CANT_EXEC_SCRIPT);
			}
			// If reading throws, the caller gets a failure result.
			return context;
		}

		/// <summary>
		/// A configured template starting with '*' is returned unchanged, and its path is resolved
		/// by ViewThread. Otherwise the built-in template named by IncludeComparator(key) is loaded
		/// from the coverpages folder beside the executing assembly. The HTML file is tried first,
		/// then the `.cover` file, and macros are expanded through ComputeComparator.
		/// </summary>
		private RC RestartThread(CoverPageType key, out string reg)
		{
			switch (key)
			{
				case CoverPageType.Attachments:
					if (m_Object.AttachmentsCoverPagePageTemplate?.StartsWith("*") ?? false)
					{
						reg = m_Object.AttachmentsCoverPagePageTemplate;
						return RC.OK;
					}
					break;
				// Message and Folders share CoverPageTemplate, and End and EndFolders share
				// EndCoverPageTemplate. Enum values not listed here go straight to the built-in
				// templates.
				case CoverPageType.Message:
				case CoverPageType.Folders:
					if (m_Object.CoverPageTemplate?.StartsWith("*") ?? false)
					{
						reg = m_Object.CoverPageTemplate;
						return RC.OK;
					}
					break;
				case CoverPageType.End:
				case CoverPageType.EndFolders:
					if (m_Object.EndCoverPageTemplate?.StartsWith("*") ?? false)
					{
						reg = m_Object.EndCoverPageTemplate;
						return RC.OK;
					}
					break;
				case CoverPageType.FolderCopiesSlip:
					if (m_Object.FolderCoverPageTemplate?.StartsWith("*") ?? false)
					{
						reg = m_Object.FolderCoverPageTemplate;
						return RC.OK;
					}
					break;
			}

			// Cleared so that every failure return leaves the out value null.
			reg = null;
			var r= RC.Fail(RC.UNKNOWN);
			try
			{
				string template = null;
				string filepath = null;
				IniFile cover   = null;
				var    isHtml   = false;

				try
				{
					//html
					filepath = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location) 
					           + @"\coverpages\" 
					           + IncludeComparator(key) 
					           + ".html";
					// Any exception while reading, such as a missing HTML file, moves on to the
					// `.cover` file. An empty HTML file fails at once without trying `.cover`.
					template = LongFile.ReadAllText(filepath);
					if (template.IsNullOrEmpty())
					{
						config.Error($"Can't extract resource {filepath}");
						return RC.Fail(RC.CANT_EXEC_SCRIPT);
					}
					isHtml = true;
				}
				catch
				{
					//cover
					filepath = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location) 
					           + @"\coverpages\" 
					           + IncludeComparator(key) 
					           + ".cover";
					// A null result is split into two errors: the file is missing, or the file
					// exists but is in the wrong format.
					cover = IniFile.FromFile(filepath);
					if (cover == null)
					{
						if (!FSExtensions.FileExists(filepath))
						{
							config.Error("Cover page file not found");
							return RC.Fail(RC.FILE_NOT_FOUND);
						}
						else
						{
							config.Error("The cover page file is not in the correct format");
							return RC.Fail(RC.INVALID_FORMAT);							
						}
					}

					// A valid `.cover` file must set General/CoverPage to true.
					if (!cover.GetBool("General", "CoverPage", false))
					{
						config.Error("The cover page file is not in the correct format");
						return RC.Fail(RC.INVALID_FORMAT);
					}
				}

				/* Expand macros */
				var macros = new MacrosWrapper()
				{
					AdditionalMacroshandler = ComputeComparator
				};

				if (isHtml)
				{
					// HTML is expanded as a whole, and an empty expansion is treated as a failure.
					template = macros.Expand(template, null, default);
					if (template.IsNullOrEmpty())
						return RC.Fail(RC.CANT_EXEC_SCRIPT);
					reg = template;
				}
				else
				{
					/* expand template */
					var editSections = cover.EnumSections("EditOper_");
					// Only the Template key of sections whose name contains EditOper_ is expanded;
					// all other ini content passes through untouched.
					if (editSections != null)
					{
						foreach (var editSection in editSections.Where(name => name.Contains("EditOper_")))
						{
							cover.SetString(editSection, "Template", macros.Expand(cover.GetString(editSection, "Template", ""), null, default));
						}
					}
					// Returned as ini text, which RunThread recognises by a leading '['.
					reg = cover.ToString();
				}

				/* Done */
				r = RC.OK;
			}
			catch (Exception e)
			{
				// Errors from loading or macro expansion are logged, and r keeps its initial
				// failure value.
				config.Error("Error creating Cover page\n" + e.Message + "\n");
			}

			return r;
		}

		/// <summary>
		/// Prints the folder copies slip, with a TagWatcher carrying the paths and state. The
		/// source is one of three: the configured '*' path, a built-in HTML template expanded with
		/// CalculateList and written to a temp file, or the built-in `.cover` fallback. When helper
		/// is set, printing is delegated to DestroyList; otherwise the file is printed and recorded
		/// in pred.
		/// </summary>
		private RC CompareThread(string value, List<StatisticPrnItem> pred, SinglePrintJob helper, List<StatisticPrnItem> printedItems)
		{
			var tag = new TagWatcher()
			{
				_ProcWatcher     = this,
				_ComparatorBase    = value,
				m_ModelBase     = helper,
				watcherBase = printedItems
			};

			var r= RC.Fail(RC.UNKNOWN);
			tag.containerBase = new MacrosWrapper()
			{
				srcFilepath = tag._ComparatorBase
			};

			tag.threadBase = false;
			tag.testsWatcher = null;
			IniFile cover = null;
			try
			{
				//from configuration
				if (m_Object.FolderCoverPageTemplate.StartsWith("*"))
				{
					tag.testsWatcher = m_Object.FolderCoverPageTemplate.TrimStart('*');
					if (tag.testsWatcher.GetExtLower() == "cover"   &&    (r = tag.ResetList(out cover)) != RC.OK)
						return r;
				}
				else
				{
					// The macro handler is set only for built-in templates; '*' files are not
					// expanded here.
					tag.containerBase.AdditionalMacroshandler = CalculateList;

					//html
					try
					{
						tag.testsWatcher = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location) 
								  + @"\coverpages\" 
								  + m_Object.FolderCoverPageTemplate 
								  + ".html";
						var template = LongFile.ReadAllText(tag.testsWatcher);
						if (template.IsNullOrEmpty())
						{
							config.Error($"Can't get cover resource {tag.testsWatcher}");
							return RC.Fail(RC.CANT_EXEC_SCRIPT);
						}
						template = tag.containerBase.Expand(template, null, default);
						if (template.IsNullOrEmpty())
							return RC.Fail(RC.CANT_EXEC_SCRIPT);
						
						// The expanded text goes to a new temp path, so the template file itself
						// is never modified.
						tag.testsWatcher = tag.InterruptList("html");
						LongFile.WriteAllText(tag.testsWatcher, template, Encoding.UTF8);
						// An exception anywhere in the HTML branch, including this write, switches
						// to the `.cover` file. The flag is set only after the write succeeds, so
						// finally deletes only a file this method created.
						tag.threadBase = true;
					}
					catch
					{
						//cover
						tag.testsWatcher = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
									+ @"\coverpages\"
									+ m_Object.FolderCoverPageTemplate
									+ ".cover";
						if ((r = tag.ResetList(out cover)) != RC.OK)
							return r;
					}
				}

				/* Print */
				var backup = m_Object.SetSettingsForFolderCoverPage();
				try
				{
					var dialog = new Printer.PrintFileParam()
					{
						additionalIni = new IniFile()
					};
					// These query keys mark the job as an additional page of type FolderCopiesSlip
					// with additional extensions disabled.
					dialog.additionalIni.SetBool("Query", "ThisIsAdditionalPage",    true);
					dialog.additionalIni.SetInt("Query", "CoverPageType",            (int)CoverPageType.FolderCopiesSlip, 0);
					dialog.additionalIni.SetBool("Query", "DisableAdditionalExts",   true);
					// A loaded `.cover` ini is merged into the query ini.
					if (cover != null)
						dialog.additionalIni.Add(cover, true);

					if (tag.m_ModelBase != null)
						r = tag.DestroyList(dialog.additionalIni);
					else
					{
						r = m_Object.PrintFile(new FileSource(tag.testsWatcher), dialog);
						// Only a successful direct print is recorded, as an HTML item with one
						// printed page.
						if (r == RC.OK)
							pred.Add(new StatisticPrnItem() { filepath = tag.testsWatcher, srcf = FileType.HTML, printedPages = 1 });
					}
				}
				finally
				{
					m_Object.RestoreSettings(backup);
				}
			}
			catch (Exception e)
			{
				config.Error(e.ToString());
			}
			finally
			{
				// Deletes only the temp HTML file, never a configured or built-in source.
				if (tag.threadBase)
					tag.testsWatcher.DeleteFile();
			}
			return r;
		}

		/// <summary>
		/// Returns the name of the parent directory of v, for example "C:\a\b\c.txt" gives "b"; if
		/// either call throws, the result is "path".
		/// </summary>
		private static string CalcThread(string v)
		{
			string u = "path";
			try
			{
				u = LongPath.GetFileName(LongPath.GetDirectoryName(v));
			}
			catch
			{
			}
			return u;
		}

		internal bool PushThread(string task, object second = null)
		{
		return false;
		}

		private void AssetThread(object sender, ExecutedRoutedEventArgs e)
		{
			QueryThread();
		}

		/// <summary>
		/// Creates the debug console once and reuses it afterwards. The size is read from
		/// Interface/DbgWindow at indexes 0 and 1 (defaults 500 and 350), and the saved History
		/// entries prefill the command box. Every call then shows the console modally.
		/// </summary>
		private void QueryThread()
		{
			if (_List == null)
			{
				int width  = mapping.GetInt("Interface", "DbgWindow", 500, 0);
				int height = mapping.GetInt("Interface", "DbgWindow", 350, 1);
				_List = WPFConsole.CreateWindow(this, CountComparator, null, out _Singleton, width, height);
				_List.Closing += RemoveComparator;
				var items = mapping.GetStringList("Interface", "History");
				if (!items.IsNullOrEmpty())
				{
					foreach (var item in items)
					{
						_Singleton.cmd.Items.Add(item);
					}
				}
			}
			// The toolbar shows the target framework, or an empty string when none is reported.
			_Singleton.SetToolBarInfoText(Win32.GetAssemblyTargetFramework() ?? $"");
			_List.Title = "Debug console";
			_List.ShowDialog();
		}

		private void InsertThread()
		{
			// Depends on _Singleton, which is only assigned when QueryThread creates the console.
			_Singleton.Print("Test\n");
			var w = new ContainerContainerMessage
			{
				Owner = this
			};
			w.ShowDialog();
			return;
		}

		/// <summary>
		/// A right-click on a column header builds a menu with an edit entry for CustomInfo or
		/// CustomText columns plus sort choices. The menu is opened and the event marked handled,
		/// so the list menu is not shown. Anywhere else, the list menu's items are enabled by
		/// selection and the custom-column submenus are rebuilt.
		/// </summary>
		private void CustomizeThread(object sender, ContextMenuEventArgs e)
		{
			if (e.OriginalSource is DependencyObject d)
			{
				var header = d.FindVisualAncestor<GridViewColumnHeader>();
				if (header != null)
				{
					if (header.Tag is GridViewColumnTagData tag)
					{
						ContextMenu menu = new ContextMenu()
						{
							Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom,
							PlacementTarget = header
						};

						if (tag.data is Common.FileListColumn property)
						{
							if (property._Container == Common.FileListColumn.Type.CustomInfo)
							{
								var edit = new MenuItem
								{
									Header = T._("Edit custom info…"),
									Tag = property
								};
								edit.Click += ResolveThread;
								menu.Items.Add(edit);
								menu.Items.Add(new Separator());
							}
							else if (property._Container == Common.FileListColumn.Type.CustomText)
							{
								var edit = new MenuItem
								{
									Header = T._("Edit text info…"),
									Tag = property
								};
								edit.Click += CreateThread;
								menu.Items.Add(edit);
								menu.Items.Add(new Separator());
							}
						}

						var asc = new MenuItem
						{
							Header      = T._("Sort ascending (A-Z)"),
							Name        = "Ascending",
							IsCheckable = true,
							IsChecked   = tag.Direction == ListSortDirection.Ascending,
							Tag         = tag
						};
						asc.Checked += PublishThread;
						menu.Items.Add(asc);

						var desc = new MenuItem
						{
							Header      = T._("Sort descending (Z-A)"),
							Name        = "Descending",
							IsCheckable = true,
							IsChecked   = tag.Direction == ListSortDirection.Descending,
							Tag         = tag
						};
						desc.Checked += PublishThread;
						menu.Items.Add(desc);

						menu.Items.Add(new Separator());

						var unsorted = new MenuItem()
						{
							Header      = T._("Unsorted"),
							Name        = "Unsorted",
							IsCheckable = true,
							IsChecked   = !ManageComparator(),
							Tag         = tag
						};
						// Click fires on every click, whereas the sort items use Checked, which
						// fires only when an item turns from unchecked to checked.
						unsorted.Click += PublishThread;
						menu.Items.Add(unsorted);

						menu.IsOpen = true;
						e.Handled = true;
						return;
					}
				}
			}

			// Only the first selected item is checked. If its RegisterException fails, open,
			// print, settings and open-folder are disabled, but removal stays enabled.
			bool selected = FileList_view.SelectedItems.Count > 0;
			bool single   = FileList_view.SelectedItems.Count == 1;
			var users  = true;
			if (selected)
			{
				var first = FileList_view.SelectedItems[0] as AccountContainer;
				if (first != null)
				{
					if (first.RegisterException() != RC.OK)
						users = false;
				}
			}

			Open_mnu    .IsEnabled = selected   &&   users;
			Print_mnu   .IsEnabled = selected   &&   users;
			ItemSettings_mnu.IsEnabled = selected &&   users;
			RemoveSelectedItems_mnu .IsEnabled = selected;
			RemovePrintedItems_mnu  .IsEnabled = FileList_view.HasItems;
			ClearList_mnu           .IsEnabled = FileList_view.HasItems;
			ResetItemStatuses_mnu   .IsEnabled = FileList_view.HasItems;

			Insert_mnu                              .IsEnabled = single;
			OpenContainingFolder_mnu    .IsEnabled = single &&   users;

			var lookup = CustomTextColumns_mnu;
			// Removes the entries added on the previous opening; i-- keeps the index valid after
			// RemoveAt.
			for (int i = 0; i < lookup.Items.Count; i++)
			{
				if (lookup.Items[i] is MenuItem item)
				{
					string header = item.Header as string;
					if (header != null  &&  header.StartsWith("Custom text "))
					{
						lookup.Items.RemoveAt(i);
						i--;
					}
				}
			}
			// The entries are ordered by uid string descending and each is inserted at index 0, so
			// they end up in ascending string order. For CustomText(2) and CustomText(10), "(2)"
			// sorts first descending, then "(10)" is inserted above it.
			var userGroup = from k in UpdateThread() where k._Container == Common.FileListColumn.Type.CustomText orderby k.m_Watcher descending select k;
			foreach (var userItem in userGroup)
			{
				if (int.TryParse(userItem.m_Watcher.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out var number))
				{
					lookup.Items.Insert(0, new MenuItem()
					{
						Header = $"Custom text {number} ({userItem.@base})",
						Tag = userItem,
						StaysOpenOnClick = true,
						IsCheckable = true,
						IsChecked = true
					});
				}
			}

			// Entries added here are recognised by a non-null Tag rather than by header text.
			for (int i = 0; i < CustomInfoColumns_mnu.Items.Count; i++)
			{
				if (CustomInfoColumns_mnu.Items[i] is MenuItem item)
				{
					if (item.Tag != null)
					{
						CustomInfoColumns_mnu.Items.RemoveAt(i);
						i--;
					}
				}
			}
			var threadGroup = from k in UpdateThread() where k._Container == Common.FileListColumn.Type.CustomInfo select k;
			// Each entry is inserted at index 0, so the menu shows them in reverse enumeration
			// order.
			foreach (var thread in threadGroup)
			{
				CustomInfoColumns_mnu.Items.Insert(0, new MenuItem()
				{
					Header           = thread.@base,
					Tag              = thread,
					StaysOpenOnClick = true,
					IsCheckable      = true,
					IsChecked        = true
				});
			}
		}

		/// <summary>
		/// Opens the editor for the column; on OK it applies the change through SortThread and
		/// refreshes the items so that cells are recomputed.
		/// </summary>
		private void ResolveThread(object sender, RoutedEventArgs e)
		{
			var item = sender as MenuItem;
			if (item != null)
			{
				var thread = item.Tag as Common.FileListColumn;
				if (thread != null)
				{
					var w = new Common.Decorator(thread)
					{
						Owner = this
					};
					if (w.ShowDialog().GetValueOrDefault(false))
					{
						SortThread(thread);
						FileList_view.Items.Refresh();
					}
				}
			}
		}

		/// <summary>
		/// Same flow as ResolveThread but with DicModelVisitor, and without refreshing the items
		/// afterwards.
		/// </summary>
		private void CreateThread(object sender, RoutedEventArgs e)
		{
				var res = sender as MenuItem;
				if (res != null)
				{
					var thread = res.Tag as Common.FileListColumn;
					if (thread != null)
					{
						var w = new DicModelVisitor(thread)
						{
							Owner = this
						};
						if (w.ShowDialog().GetValueOrDefault(false))
						{
							SortThread(thread);
						}
					}
				}
		}

		/// <summary>
		/// Unsorted clears sorting through SetupComparator. Ascending and Descending find the
		/// column whose header Tag is t and simulate a click on that header through FileList_sort.
		/// </summary>
		private void PublishThread(object sender, RoutedEventArgs e)
		{
			var item = sender as MenuItem;
			if (item != null)
			{
				object tag = item.Tag;
				var t = tag as GridViewColumnTagData;
				if (t != null)
				{
					switch (item.Name)
					{
						case "Unsorted":
							{
								SetupComparator();
							}
							break;
						case "Ascending":
						case "Descending":
							{
								if (FileList_view.View is GridView grid)
								{
									object aMember = grid.Columns.First(column => ((GridViewColumnHeader)column.Header).Tag == t).Header;
									var header = aMember as GridViewColumnHeader;
									if (header != null)
									{
										// Queued at ContextIdle so that the simulated click runs
										// only after the menu has finished closing.
										this.Dispatcher.BeginInvoke((Action)(() => this.FileList_sort(this.FileList_view, new RoutedEventArgs(GridViewColumnHeader.ClickEvent, header))), System.Windows.Threading.DispatcherPriority.ContextIdle);
									}
								}
							}
							break;
					}
				}
			}
		}

		/// <summary>
		/// Entries the user unchecked are handed on: custom text entries by the number in their
		/// header, so "Custom text 3 (Notes)" gives DefineThread(3), and custom info entries by
		/// their tagged column through CloneThread.
		/// </summary>
		private void SetThread(object sender, ContextMenuEventArgs e)
		{
			for (int i = 0; i < CustomTextColumns_mnu.Items.Count; i++)
			{
				if (CustomTextColumns_mnu.Items[i] is MenuItem item)
				{
					if (item.IsCheckable  &&  !item.IsChecked)
					{
						string header = item.Header as string;
						if (header != null  &&  header.StartsWith("Custom text ")  &&  int.TryParse(header.TrimStart("Custom text ", true, StringComparison.OrdinalIgnoreCase).Split(' ')[0], out int cn))
						{
							DefineThread(cn);
						}
					}
				}
			}
			for (int i = 0; i < CustomInfoColumns_mnu.Items.Count; i++)
			{
				if (CustomInfoColumns_mnu.Items[i] is MenuItem item)
				{
					if (item.IsCheckable  &&  !item.IsChecked)
					{
						if (item.Tag is Common.FileListColumn thread)
						{
							CloneThread(thread);
						}
					}
				}
			}
		}

		/// <summary>
		/// Does nothing when RegisterException fails. A plain file is opened through the shell. An
		/// archived entry is first extracted to the temp folder with the source password, and it is
		/// not opened if extraction fails.
		/// </summary>
		private void CallThread(AccountContainer def)
		{
			if (def.RegisterException() != RC.OK)
				return;

			if (def.Archive.IsNullOrEmpty())
			{
				Win32.ShellExecute(def.ConcatAlgo());
			}
			else
			{
				/* Extract */
				string temp;
				if (Archive.ExtractFileToTemp(def.Archive, def.ConcatAlgo(), m_Object.TempFolderPath, out temp, new Archive.ExtractFileParam() { srcPwd = m_Object.srcPwd }) == RC.OK)
				{
					/* Open */
					Win32.ShellExecute(temp);
				}
			}
		}
	}
}
