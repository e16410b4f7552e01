/*
 * Manages the file list's grid columns and builds cover pages for a print job, all working on the
 * `Advisor` window's state. Column handlers save the current layout into
 * `creator.annotationStrategy`, or pass that list or null to `ValidateMapping`. They also find
 * custom text and info columns by parsing header tag ids such as "CustomText(3)". Cover pages are
 * loaded through `CallMapping`, `CalculateMapping` and `MapMapping`, which hold the resolved
 * template in one string and render it into a temporary file under `m_Event.TempFolderPath` to
 * count its pages. `CompareMapping` renders and prints a folder cover page. The context-menu
 * handlers rebuild column and list menus each time they open and apply the user's checkbox
 * choices.
 */
using Microsoft.Win32;
using PrintConductor.Classes;
using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Schemes;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using static TaskProcessor.Communicator.Printer;
using static Utils.Win32;
using static Utils.LongPath;
using static Utils.LongFile;
using RC = Utils.RC;
using Utils;
using Utils.Controls;
using TaskProcessor.Communicator;
using System.Reflection;
using Utils.Localization;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows.Markup;

namespace PrintConductor.Structs
{
	/// <summary>
	/// Логика взаимодействия для Advisor.xaml
	/// </summary>
	public partial class Advisor : Window
	{

		#region Column visibility config

		/// <summary>
		/// Records one Mapping per grid column, in current display order: the header tag's Uid, a
		/// value from ConcatMapping with 100, whether the column sorts ascending, and its sort
		/// index. Any previously saved list is replaced, not merged.
		/// </summary>
		private void ForgotMapping(object sender, RoutedEventArgs e) {
			creator.annotationStrategy = new List<Mapping>();
			foreach (var c in (FileList_view.View as GridView).Columns) {
				var d = (GridViewColumnTagData)((GridViewColumnHeader)c.Header).Tag;
				creator.annotationStrategy.Add(new Mapping() {
					m_Strategy = true,
					m_Importer = d.Uid,
					_Reg = ConcatMapping(c, 100),
					_Instance = d.Direction == System.ComponentModel.ListSortDirection.Ascending,
					_Value = d.sortIndex
				});
			}
			// Raises the change so bindings on IsLoadCustomColumnConfigurationEnabled re-read it
			// now that a saved configuration exists.
			OnPropertyChanged("IsLoadCustomColumnConfigurationEnabled");
		}

		private void VerifyMapping(object sender, RoutedEventArgs e) {
			// Passes the list saved by ForgotMapping, which may still be null if nothing was
			// saved.
			ValidateMapping(creator.annotationStrategy);
		}

		#endregion

		#region Column configuration reset

		private void ComputeMapping(object sender, RoutedEventArgs e) {
			List<Mapping> t = null;
			// Passes an explicitly null list, unlike VerifyMapping which passes the saved
			// configuration.
			ValidateMapping(t);
		}

		#endregion

		#region Custom text and info columns

		/// <summary>
		/// Collects the numbers of all columns whose tag id has the form "CustomText(N)"; for
		/// example ids "CustomText(3)", "CustomText(1)", "CustomText(3)" give [1, 3]. Returns null
		/// rather than an empty list when no such column exists.
		/// </summary>
		internal List<int> ListMapping() {
			List<int> c_item_list = null;
			foreach (var c in (FileList_view.View as GridView).Columns) {
				var data = ((GridViewColumnHeader)c.Header).Tag as GridViewColumnTagData;
				if (data != null && data.Uid.StartsWith("CustomText(") && int.TryParse(data.Uid.TrimStart("CustomText(", true).TrimEnd(")", true), out var item_num)) {
					if (c_item_list == null) {
						c_item_list = new List<int>();
					}
					c_item_list.Add(item_num);
				}
			}
			if (c_item_list != null) {
				// Duplicates are removed before sorting, so each number appears once, in ascending
				// order.
				c_item_list = c_item_list.Distinct().ToList();
				c_item_list.Sort();
			}
			return c_item_list;
		}

		/// <summary>
		/// Returns the Mapping attached to the first "CustomText(N)" column whose N equals
		/// min_reference. The search stops at that first match even when its tag data is not a
		/// Mapping, returning null in that case.
		/// </summary>
		internal Mapping ManageMapping(int min_reference) {
			GridViewColumnTagData data;
			foreach (var c in (FileList_view.View as GridView).Columns) {
				data = ((GridViewColumnHeader)c.Header).Tag as GridViewColumnTagData;
				if (data != null && data.Uid.StartsWith("CustomText(") && int.TryParse(data.Uid.TrimStart("CustomText(", true).TrimEnd(")", true), out var item_num) && min_reference == item_num) {
					if (data.data is Mapping mapping) {
						return mapping;
					}
					return null;
				}
			}
			return null;
		}

		/// <summary>
		/// Same as ListMapping but for ids of the form "CustomInfo(N)": distinct numbers in
		/// ascending order, or null when there are none.
		/// </summary>
		internal List<int> MoveMapping() {
			List<int> c_item_list = null;
			foreach (var c in (FileList_view.View as GridView).Columns) {
				var data = ((GridViewColumnHeader)c.Header).Tag as GridViewColumnTagData;
				if (data != null && data.Uid.StartsWith("CustomInfo(") && int.TryParse(data.Uid.TrimStart("CustomInfo(", true).TrimEnd(")", true), out var item_num)) {
					if (c_item_list == null) {
						c_item_list = new List<int>();
					}
					c_item_list.Add(item_num);
				}
			}
			if (c_item_list != null) {
				c_item_list = c_item_list.Distinct().ToList();
				c_item_list.Sort();
			}
			return c_item_list;
		}

		#region Cover pages

		/// <summary>
		/// Builds the cover page of type i in a temporary file and fills role with its page counts,
		/// layout type and file name. If hasvisitor is set, colour and black-and-white pages are
		/// counted separately; otherwise only the total is counted. The temporary file is deleted
		/// in the finally block whatever the outcome.
		/// </summary>
		internal RC MapMapping(CoverPageType i, bool hasvisitor, out HelperMethodClass role) {
			role = new HelperMethodClass();
			string m_Seed = null;
			RC m_Mapper = RC.UNKNOWN_ERROR;
			try {
				m_Mapper = CalculateMapping(i, out var m_Record);
				if (m_Mapper != RC.S_OK)
					return m_Mapper;
				// Content starting with '[' (after an optional byte order mark) is taken as an
				// INI-style cover definition, anything else as HTML text.
				if (m_Record.TrimStart('\uFEFF').StartsWith("[", StringComparison.Ordinal)) {
					m_Seed = LongPath.Combine(m_Event.TempFolderPath, MakeCoverFilename("NAME", i, "pdf"));
					// An INI cover is applied to a blank A4 PDF written first, so the conversion
					// has a page to lay out onto.
					LongFile.WriteAllBytes(m_Seed, Const.BlankA4_PDF);
					IniFile m_Scanner = IniFile.FromString(m_Record);
					// The General section only marks the file as a cover page, so it is dropped
					// before the settings are handed to the converter.
					m_Scanner.RemoveSection("General");
					m_Mapper = m_Event.ConvertFile(new FileSource(m_Seed), m_Event.TempFolderPath, FileType.FormatLayout, out var result, m_Scanner);
					if (m_Mapper != RC.S_OK)
						return m_Mapper;
					// The converter reports its output file under Result/F_0. Renaming it over
					// m_Seed keeps the same path for page counting and for the final delete.
					if (!FSExtensions.RenameFile(
						result.GetString("Result", "F_0"), m_Seed, ExistingFileMode.Overwrite))
						return RC.FILE_IO_ERROR;
					role._Proccesor = FileType.FormatLayout;
				}
				else {
					m_Seed = LongPath.Combine(m_Event.TempFolderPath, MakeCoverFilename("NAME", i, "html"));
					LongFile.WriteAllText(m_Seed, m_Record, Encoding.UTF8);
					role._Proccesor = FileType.BodyLayout;
				}
				if (hasvisitor) {
					m_Mapper = m_Event.GetColorBWPagesCount(m_Seed, null, out role._Order, out role._Product, out role.helper, creator.m_ServiceStrategy, m_Event.srcPwd);
				}
				else {
					m_Mapper = m_Event.GetPagesCount(m_Seed, null, out role._Order, creator.m_ServiceStrategy, creator.m_MerchantStrategy, m_Event.srcPwd);
				}
				role.filter = GetFileName(m_Seed);
				return m_Mapper;
			}
			catch (Exception ex) {
				// An exception is logged and the last RC assigned is returned, which is
				// UNKNOWN_ERROR if nothing had run yet.
				m_Utils.Error(ex.ToString());
			}
			finally {
				m_Seed.DeleteFile();
			}
			return m_Mapper;
		}

		/// <summary>
		/// Resolves the template text through CallMapping. A result starting with '*' is treated as
		/// a path after the star: a ".cover" file is read as UTF-16 (Encoding.Unicode), any other
		/// file with the default encoding. An empty or unreadable file yields
		/// VISITOR_COVERPAGE_ERROR.
		/// </summary>
		private RC CalculateMapping(CoverPageType param, out string ivk) {
			RC m_Context = CallMapping(param, out ivk);
			if (m_Context != RC.S_OK)
				return m_Context;
			if (!ivk.StartsWith('*'))
				return RC.S_OK;
			try {
				string m_Xsd = ivk.Substring(1);
				if (m_Xsd.GetExtLower() == "cover") {
					ivk = LongFile.ReadAllText(m_Xsd, Encoding.Unicode);
				}
				else {
					ivk = LongFile.ReadAllText(m_Xsd);
				}
				if (ivk.IsNullOrEmpty()) {
					m_Utils.Error($"Can't load file {m_Xsd} or file is empty");
					return RC.VISITOR_COVERPAGE_ERROR;
				}
				m_Context = RC.S_OK;
			}
			catch (Exception ex) {
				m_Utils.Error("Error loading Cover page\n" + ex.Message + "\n");
				m_Context = RC.VISITOR_COVERPAGE_ERROR;
			}
			return m_Context;
		}

		/// <summary>
		/// Returns in token either a "*path" template taken unchanged from m_Event, or the built-in
		/// template for this cover type with its macros expanded. Free and Inline share the main
		/// cover template, and Ending and InlineEnding share the end template.
		/// </summary>
		private RC CallMapping(CoverPageType key, out string token) {
			switch (key) {
				case CoverPageType.Attachments:
					if (m_Event.AttachmentsCoverPagePageTemplate?.StartsWith("*") ?? false) {
						token = m_Event.AttachmentsCoverPagePageTemplate;
						return RC.S_OK;
					}
					break;
				case CoverPageType.Free:
				case CoverPageType.Inline:
					if (m_Event.CoverPageTemplate?.StartsWith("*") ?? false) {
						token = m_Event.CoverPageTemplate;
						return RC.S_OK;
					}
					break;
				case CoverPageType.Ending:
				case CoverPageType.InlineEnding:
					if (m_Event.EndCoverPageTemplate?.StartsWith("*") ?? false) {
						token = m_Event.EndCoverPageTemplate;
						return RC.S_OK;
					}
					break;
				case CoverPageType.Folder:
					if (m_Event.FolderCoverPageTemplate?.StartsWith("*") ?? false) {
						token = m_Event.FolderCoverPageTemplate;
						return RC.S_OK;
					}
					break;
			}
			token = null;
			RC m_Model = RC.UNKNOWN_ERROR;
			try {
				string m_Response = null;
				string m_Query = null;
				IniFile m_Authenticator = null;

				bool target = false;
				try {
					// The built-in template is looked up first as coverpages\<name>.html beside
					// the executing assembly. If anything in this block throws, the catch below
					// tries the ".cover" file of the same name instead.
					m_Query = GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\coverpages\" + PatchImporter(key) + ".html";
					m_Response = LongFile.ReadAllText(m_Query);
					// An HTML file that reads as empty is an error here and does not fall back to
					// the ".cover" file.
					if (m_Response.IsNullOrEmpty()) {
						m_Utils.Error($"Can't extract resource {m_Query}");
						return RC.VISITOR_COVERPAGE_ERROR;
					}
					target = true;
				}
				catch {
					m_Query = GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\coverpages\" + PatchImporter(key) + ".cover";
					m_Authenticator = IniFile.FromFile(m_Query);
					// A null parse result is split into two errors: file absent (NOT_FOUND) or
					// present but unparsable (BAD_FORMAT).
					if (m_Authenticator == null) {
						if (!m_Query.FileExists()) {
							m_Utils.Error("Cover page file not found");
							return RC.VISITOR_COVERPAGE_NOT_FOUND;
						}
						else {
							m_Utils.Error("The cover page file is not in the correct format");
							return RC.VISITOR_COVERPAGE_BAD_FORMAT;
						}
					}
					// A ".cover" file counts as valid only if General/CoverPage is true; a missing
					// key defaults to false.
					if (!m_Authenticator.GetBool("General", "CoverPage", false)) {
						m_Utils.Error("The cover page file is not in the correct format");
						return RC.VISITOR_COVERPAGE_BAD_FORMAT;
					}
				}
				MacrosWrapper m_Ioc = new MacrosWrapper() { AdditionalMacroshandler = RevertStrategy };

				if (target) {
					m_Response = m_Ioc.Expand(m_Response);
					if (m_Response.IsNullOrEmpty())
						return RC.VISITOR_COVERPAGE_ERROR;
					token = m_Response;
				}
				else {
					// For a ".cover" file only the Template values in sections named "EditOper_…"
					// get macro expansion; the whole INI is then serialized back into token.
					var lst = m_Authenticator.EnumSections("EditOper_");
					if (lst != null) {
						foreach (var m_Repository in lst.Where(In => In.StartsWith("EditOper_", StringComparison.Ordinal))) {
							m_Authenticator.SetString(m_Repository, "Template", m_Ioc.Expand(m_Authenticator.GetString(m_Repository, "Template", "")));
						}
					}
					token = m_Authenticator.ToString();
				}
				m_Model = RC.S_OK;
			}
			catch (Exception ex) {
				m_Utils.Error("Error creating Cover page\n" + ex.Message + "\n");
			}
			return m_Model;
		}
		#endregion

		#region Folder cover pages
		/// <summary>
		/// Prints a folder cover page for folder path i. If comp is set, the page goes through
		/// role.ReflectModel; otherwise it is printed directly and recorded in second. The
		/// AdvisorMethod helper carries the state that its ValidateModel, QueryModel and
		/// ReflectModel calls use.
		/// </summary>
		private RC CompareMapping(string i, List<StatisticPrnItem> second, SinglePrintJob comp, List<StatisticPrnItem> map2) {
			AdvisorMethod role = new AdvisorMethod();
			role._AuthenticationMethod = this;
			role.roleMethod = i;
			role._ClientMethod = comp;
			role._FieldMethod = map2;
			RC m_Server = RC.UNKNOWN_ERROR;
			role._ExceptionMethod = new MacrosWrapper() { srcFilepath = role.roleMethod };
			role.m_ModelMethod = false;
			role.m_TagMethod = null;
			IniFile m_Observer = null;

			try {
				// A "*path" template is used as the file itself; only a ".cover" path goes through
				// ValidateModel, which fills m_Observer with the cover settings.
				if (m_Event.FolderCoverPageTemplate.StartsWith("*")) {
					role.m_TagMethod = m_Event.FolderCoverPageTemplate.TrimStart('*');
					if (role.m_TagMethod.GetExtLower() == "cover")
						if ((m_Server = role.ValidateModel(out m_Observer)) != RC.S_OK)
							return m_Server;
				}
				else {
					// Add processing of macros in the Resources
					role._ExceptionMethod.AdditionalMacroshandler = ListAuthentication;

					try {
						// Load the resource file
						role.m_TagMethod = GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\coverpages\" + m_Event.FolderCoverPageTemplate + ".html";
						string m_Visitor = LongFile.ReadAllText(role.m_TagMethod);

						if (m_Visitor.IsNullOrEmpty()) {
							m_Utils.Error($"Can't get cover resource {role.m_TagMethod}");
							return RC.VISITOR_COVERPAGE_ERROR;
						}
						// Expand all macros
						m_Visitor = role._ExceptionMethod.Expand(m_Visitor);
						if (m_Visitor.IsNullOrEmpty())
							return RC.VISITOR_COVERPAGE_ERROR;
						// Write the resource to a temporary file
						role.m_TagMethod = role.QueryModel("html");
						LongFile.WriteAllText(role.m_TagMethod, m_Visitor, Encoding.UTF8);
						role.m_ModelMethod = true;
					}
					catch {
						role.m_TagMethod = GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\coverpages\" + m_Event.FolderCoverPageTemplate + ".cover";
						if ((m_Server = role.ValidateModel(out m_Observer)) != RC.S_OK)
							return m_Server;
					}
				}
				// Set cover page settings
				IniFile m_Service = m_Event.SetSettingsForFolderCoverPage();
				try {
					// Set special options
					PrintFileParam m_Interceptor = new PrintFileParam();
					m_Interceptor.additionalIni = new IniFile();
					// These Query flags mark the job as an added folder cover page and disable
					// additional extensions for it.
					m_Interceptor.additionalIni.SetBool("Query", "ThisIsAdditionalPage", true);
					m_Interceptor.additionalIni.SetInt("Query", "CoverPageType", (int)CoverPageType.Folder);
					m_Interceptor.additionalIni.SetBool("Query", "DisableAdditionalExts", true);
					if (m_Observer != null)
						m_Interceptor.additionalIni.Add(m_Observer);
					if (role._ClientMethod != null) {
						m_Server = role.ReflectModel(m_Interceptor.additionalIni);
					}
					else {
						m_Server = m_Event.PrintFile(new FileSource(role.m_TagMethod), m_Interceptor);
						if (m_Server == RC.S_OK)
							second.Add(new StatisticPrnItem() { filepath = role.m_TagMethod, srcf = FileType.BodyLayout, printedPages = 1 });
					}
				}
				finally {
					m_Event.RestoreSettings(m_Service);
				}
				return m_Server;
			}
			catch (Exception exc) {
				m_Utils.Error(exc.ToString());
			}
			finally {
				if (role.m_ModelMethod)
					role.m_TagMethod.DeleteFile();
			}
			return m_Server;
		}
		/// <summary>
		/// Returns the name of the folder containing info, for example "C:\docs\reports\a.pdf"
		/// gives "reports". Falls back to the literal "path" if the path cannot be split.
		/// </summary>
		private static string DisableMapping(string info) {
			string m_Exception = "path";
			try {
				m_Exception = GetFileName(GetDirectoryName(info));
			}
			catch { }
			return m_Exception;
		}
		private SchemaItem ResetMapping(string reference, object contextData = null) {
			// Ignores both arguments and always reports success.
			return new SchemaItem { _MapperImporter = true, m_ParamsImporter = RC.S_OK };
		}
		private bool ReadImporter { get => false; }
		#endregion
		#endregion

		#region Dbg console

		#region Команды

		#region Обработчики команд

		/// <summary>
		/// Активирует модальное диалоговое окно, содержащее WPFConsole
		/// </summary>
		private void IncludeMapping(object sender, ExecutedRoutedEventArgs e) {
			AwakeMapping();
		}
		/// <summary>
		/// Creates the debug console window only on first use and reuses it afterwards. Width and
		/// height come from entries 0 and 1 of Interface/DbgWindow (defaults 500 and 350), and
		/// saved command history fills the input box.
		/// </summary>
		private void AwakeMapping() {
			if (_Model == null) {
				int w = ((IniFile)broadcaster).GetInt("Interface", "DbgWindow", 500);
				int h = ((IniFile)broadcaster).GetInt("Interface", "DbgWindow", 350, 1);

				_Model = WPFConsole.CreateWindow(this, VisitImporter, null, out _Authentication, w, h);
				_Model.Closing += SortImporter;
				var history = ((IniFile)broadcaster).GetStringList("Interface", "History");
				if (!history.IsNullOrEmpty() ) {
					foreach (var i in history)
						_Authentication.cmd.Items.Add(i);
				}
			}
			// Toolbar text and title are set on every call, then the console is shown modally.
			_Authentication.SetToolBarInfoText(GetAssemblyTargetFramework(null) ?? "");
			_Model.Title = "Debug console";
			_Model.ShowDialog();
		}

		/// <summary>
		/// Writes a test line to the console and opens a PropertyStrategy dialog owned by this
		/// window.
		/// </summary>
		private void RunMapping() {
			_Authentication.Print("Test\n");
			new PropertyStrategy(null) {
				Owner = this
			}.ShowDialog();
		}

		#endregion

		#endregion

		#endregion

		#region Context menus

		/// <summary>
		/// Right-clicking a column header builds a fresh header menu and marks the event handled,
		/// so the list menu is not shown. Anywhere else, the existing list menu's items are enabled
		/// from the current selection and its custom column submenus are rebuilt.
		/// </summary>
		private void CloneMapping(object sender, ContextMenuEventArgs e) {
			var src = e.OriginalSource as DependencyObject;
			var hea = src != null ? Func.FindVisualAncestor<GridViewColumnHeader>(src) : null;
			if (hea != null) {
				var dat = hea.Tag as GridViewColumnTagData;
				if (dat != null) {
					var mn_cm = new ContextMenu() { Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom, PlacementTarget = hea };

					var mer = dat.data as Mapping;
					if (mer != null) {
						// Only custom info and custom text columns get an edit item, each opening
						// its own dialog through FlushMapping or UpdateMapping.
						if (mer.wrapper == Mapping.Type.CustomInfo) {
							var edi = new MenuItem() { Header = T._("Edit custom info…"), Tag = mer };
							edi.Click += FlushMapping;
							mn_cm.Items.Add(edi);
							mn_cm.Items.Add(new Separator());
						}
						else if (mer.wrapper == Mapping.Type.CustomText) {
							var edi = new MenuItem() { Header = T._("Edit text info…"), Tag = mer };
							edi.Click += UpdateMapping;
							mn_cm.Items.Add(edi);
							mn_cm.Items.Add(new Separator());
						}
					}

					var mn_asc = new MenuItem() { Header = T._("Sort ascending (A-Z)"), Name = "Ascending", IsCheckable = true, IsChecked = dat.Direction == System.ComponentModel.ListSortDirection.Ascending, Tag = dat };
					mn_asc.Checked += TestMapping;
					mn_cm.Items.Add(mn_asc);
					var mn_dsc = new MenuItem() { Header = T._("Sort descending (Z-A)"), Name = "Descending", IsCheckable = true, IsChecked = dat.Direction == System.ComponentModel.ListSortDirection.Descending, Tag = dat };
					mn_dsc.Checked += TestMapping;
					mn_cm.Items.Add(mn_dsc);
					mn_cm.Items.Add(new Separator());
					// Unsorted listens to Click rather than Checked, so choosing it works even
					// when it is already checked.
					var mn_unsrtd = new MenuItem() { Header = T._("Unsorted"), Name = "Unsorted", IsCheckable = true, IsChecked = !SelectStrategy(), Tag = dat };
					mn_unsrtd.Click += TestMapping;
					mn_cm.Items.Add(mn_unsrtd);

					mn_cm.IsOpen = true;
					e.Handled = true;
					return;
				}
			}

			// no_selection holds whether at least one item is selected; only the first selected
			// item is checked for being a folder.
			bool no_selection = FileList_view.SelectedItems.Count > 0;
			bool single_selection = FileList_view.SelectedItems.Count == 1;
			bool no_folders = true;
			if (no_selection) {
				VisitorWrapper tem = FileList_view.SelectedItems[0] as VisitorWrapper;
				if (tem != null && tem.RegisterSingleton() != FileType.None) {
					no_folders = false;
				}
			}
			Open_mnu.IsEnabled = no_selection & no_folders;
			Print_mnu.IsEnabled = no_selection & no_folders;
			ItemSettings_mnu.IsEnabled = no_selection & no_folders;
			RemoveSelectedItems_mnu.IsEnabled = no_selection;
			RemovePrintedItems_mnu.IsEnabled = FileList_view.HasItems;
			ClearList_mnu.IsEnabled = FileList_view.HasItems;
			ResetItemStatuses_mnu.IsEnabled = FileList_view.HasItems;
			Insert_mnu.IsEnabled = single_selection;
			OpenContainingFolder_mnu.IsEnabled = single_selection & no_folders;


			// Removes the previously generated "Custom text …" entries; i is stepped back after
			// each removal so the next item is not skipped.
			for (int i = 0; i < CustomTextColumns_mnu.Items.Count; i++) {
				MenuItem mi = CustomTextColumns_mnu.Items[i] as MenuItem;
				if (mi != null) {
					string h = mi.Header as string;
					if (h != null && h.StartsWith("Custom text ")) {
						CustomTextColumns_mnu.Items.RemoveAt(i);
						i--;
					}
				}
			}
			// Items are taken in descending id order and each is inserted at index 0, so the menu
			// ends up ascending. For example "CustomText(2)" then "CustomText(1)" gives 1, 2,
			// shown as "Custom text 1 (name)".
			foreach (Mapping i in InstantiateMapping().Where(I => I.m_Importer.StartsWith("CustomText(")).OrderByDescending(I => I.m_Importer)) {
				if (int.TryParse(i.m_Importer.TrimStart("CustomText(", true).TrimEnd(")", true), out var item_num))
					CustomTextColumns_mnu.Items.Insert(0, new MenuItem() { Header = string.Format("Custom text {0} ({1})", item_num, i.interpreter), Tag = i, StaysOpenOnClick = true, IsCheckable = true, IsChecked = true });
			}

			// Only tagged entries are generated ones; untagged static items of this submenu stay
			// in place.
			for (int i = 0; i < CustomInfoColumns_mnu.Items.Count; i++) {
				MenuItem mi = CustomInfoColumns_mnu.Items[i] as MenuItem;
				if (mi != null && mi.Tag != null) {
					CustomInfoColumns_mnu.Items.RemoveAt(i);
					i--;
				}
			}
			foreach (Mapping i in InstantiateMapping().Where(I => I.wrapper == Mapping.Type.CustomInfo)) {
				CustomInfoColumns_mnu.Items.Insert(0, new MenuItem() { Header = i.interpreter, Tag = i, StaysOpenOnClick = true, IsCheckable = true, IsChecked = true });
			}
		}

		/// <summary>
		/// Edits a custom info column in an Account dialog. On OK, ExcludeMapping is called with
		/// the edited Mapping and the list is refreshed so cells show the new values.
		/// </summary>
		private void FlushMapping(object sender, RoutedEventArgs e) {
			var me_l = sender as MenuItem;
			if (me_l != null) {
				var dat = me_l.Tag as Mapping;
				if (dat != null) {
					var dlg = new Account(dat) { Owner = this }.ShowDialog();
					if (dlg.GetValueOrDefault()) {
						ExcludeMapping(dat);
						FileList_view.Items.Refresh();
					}
				}
			}
		}

		/// <summary>
		/// Edits a custom text column in a ParserMethodClass dialog and calls ExcludeMapping on OK,
		/// without refreshing the list.
		/// </summary>
		private void UpdateMapping(object sender, RoutedEventArgs e) {
			var mn_c1 = sender as MenuItem;
			if (mn_c1 != null) {
				var dta = mn_c1.Tag as Mapping;
				if (dta != null) {
					var dlg = new ParserMethodClass(dta) { Owner = this }.ShowDialog();

					if (dlg.GetValueOrDefault()) {
						ExcludeMapping(dta);
					}
				}
			}
		}

		/// <summary>
		/// Acts on the menu item's Name: Unsorted calls ViewStrategy, while Ascending and
		/// Descending re-assign the sort command of the column whose header tag is this same tag
		/// object.
		/// </summary>
		private void TestMapping(object sender, RoutedEventArgs e) {
			var asc_itm = sender as MenuItem;
			if (asc_itm != null) {
				object dat = asc_itm.Tag;
				var gvi = dat as GridViewColumnTagData;
				if (gvi != null) {
					switch (asc_itm.Name) {
						case "Unsorted":
							ViewStrategy();
							break;
						case "Ascending":
						case "Descending":
							if ((FileList_view.View as GridView) is GridView list_f && list_f.Columns.First(col => ((GridViewColumnHeader)col.Header).Tag == gvi).Header is GridViewColumnHeader column) {
								// Deferred to ContextIdle so it runs after the menu has closed.
								// Setting Command to null first makes the assignment a real change
								// even when SortCommand was already set.
								this.Dispatcher.BeginInvoke((Action)(() => {
									column.Command = null;
									column.Command = ICSharpCode.TreeView.SharpTreeView.SortCommand;
								}), DispatcherPriority.ContextIdle);
							}
							break;
						default:
							return;
					}
				}
			}
		}

		/// <summary>
		/// Applies unchecked entries from the custom column submenus. For a text item, the number
		/// comes from its header: "Custom text 2 (Title)" becomes "2 (Title)", is cut at the space
		/// to "2", and is passed to ConnectMapping.
		/// </summary>
		private void FillMapping(object sender, ContextMenuEventArgs e) {
			for (int i = 0; i < CustomTextColumns_mnu.Items.Count; i++) {
				if (CustomTextColumns_mnu.Items[i] is MenuItem hea && hea.IsCheckable && !hea.IsChecked) {
					string h_txt = hea.Header as string;
					if (h_txt != null && h_txt.StartsWith("Custom text ")) {
						string num_txt = h_txt.TrimStart("Custom text ", true);
						int sp = num_txt.IndexOf(' ');
						if (sp >= 0)
							num_txt = num_txt.Substring(0, sp);
						if (int.TryParse(num_txt, out var item_num)) {
							ConnectMapping(item_num);
						}
					}
				}
			}
			// Unchecked custom info entries carry their Mapping in Tag, which goes straight to
			// CustomizeMapping.
			for (int i = 0; i < CustomInfoColumns_mnu.Items.Count; i++) {
				if (CustomInfoColumns_mnu.Items[i] is MenuItem hea && hea.IsCheckable && !hea.IsChecked) {
					if (hea.Tag is Mapping ct) {
						CustomizeMapping(ct);
					}
				}
			}
		}

		#endregion
	}
}
