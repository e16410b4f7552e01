/*
 * Shows and edits print settings for one or more items in a modal property grid, taking each
 * field's default from the global print settings on the main window. On load, SelectMethod fills
 * the grid with the item's own values. A second list, built only from the global settings, is kept
 * for the reset button. Paper sources and sizes come from the printer named in the item's profile.
 * Choosing another printer in the profile picker calls back into the dialog, which swaps those
 * fields for the new printer's lists. OK reads the grid back as INI sections and writes each value
 * onto the item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Structs
{
	public partial class StubWrapperStructBuilder : Window, IComponentConnector
	{
		/// <summary>
		/// Grid items built only from the global settings, using the same sections and keys as the
		/// item grid. Because the keys match, reset can swap this list in and OK reads it back with
		/// no special handling.
		/// </summary>
		private Utils.Controls.PropertyItemList m_DefaultItems;
		/// <summary>
		/// Item being edited. OK writes straight into it, and SelectMethod may already have given
		/// it an empty watermark list before the user confirms.
		/// </summary>
		private readonly PrintConductor.Common.VisitorWrapper m_Item;
		private readonly Advisor m_Advisor;
		/// <summary>
		/// Printer whose paper lists the grid currently shows. OnPrinterSelected compares against
		/// it so that picking the same printer again does nothing.
		/// </summary>
		private string m_PrinterName;
		/// <summary>
		/// Shared by every instance and by the static SelectMethod. It is created on the first
		/// construction and passed to the watermark and collage editors.
		/// </summary>
		private static IniFile m_DesignIni;
		public StubWrapperStructBuilder(PrintConductor.Common.VisitorWrapper item, bool multiple)
		{
			// The as-cast gives null if the main window is not an Advisor, and later member access
			// on this field would then throw.
			m_Advisor = Application.Current.MainWindow as Advisor;
			m_Item = item;
			// The multiple flag only changes the title; the grid contents are built the same way
			// either way.
			Title = T._(multiple ? "Settings for selected items" : "Item settings");
			(Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
			InitializeComponent();
			// Set after InitializeComponent because the button exists only once the XAML has been
			// loaded.
			ResetToDefault_btn.Content = string.Format(T._("Use {0} Settings"), "Print Conductor");
			if (m_DesignIni == null)
			{
				m_DesignIni = new IniFile();
				m_DesignIni.SetBool("DialogDesign", "ForOneDocument", true);
			}
		}
		/// <summary>
		/// Output order follows the dictionary's enumeration, and an empty dictionary gives an
		/// empty list. This lets the per-page tray maps feed the grid's pair editor.
		/// </summary>
		private static List<Tuple<string, int>> ToTupleList(Dictionary<string, int> first)
		{
			List<Tuple<string, int>> list = new List<Tuple<string, int>>();
			foreach (KeyValuePair<string, int> item in first)
			{
				list.Add(new Tuple<string, int>(item.Key, item.Value));
			}
			return list;
		}
		/// <summary>
		/// Uses the printer from the item's profile when one is set, and the global printer
		/// otherwise. If that is the global printer, the lists come straight from the global
		/// settings. Otherwise a clone is renamed, so the other printer's lists are read without
		/// changing the global settings. Example: global printer A and profile printer B give a
		/// clone named B.
		/// </summary>
		internal static void InvokeMethod(PrintConductor.Common.VisitorWrapper entry, out List<Tuple<string, int>> paperSources, out List<Tuple<string, int>> paperSizes)
		{
			var advisor = Application.Current.MainWindow as Advisor;
			var prnName = (entry.PrinterProfile.IsNullOrEmpty() ? (advisor.m_Event.ps.PrinterName) : (entry.PrinterProfile.printerName));
			if (prnName == advisor.m_Event.ps.PrinterName)
			{
				paperSources = advisor.m_Event.ps.PaperSources.Dict2IniUIList(-3);
				paperSizes = advisor.m_Event.ps.PaperSizes.Dict2IniUIList();
			}
			else
			{
				var printSettings = advisor.m_Event.ps.Clone();
				printSettings.PrinterName = prnName;
				paperSources = printSettings.PaperSources.Dict2IniUIList(-3);
				paperSizes = printSettings.PaperSizes.Dict2IniUIList();
			}
		}
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			try
			{
				// Resolves the printer the same way InvokeMethod does and records it, so
				// OnPrinterSelected can tell when the user has picked a different one.
				m_PrinterName = (m_Item.PrinterProfile.IsNullOrEmpty() ? (m_Advisor.m_Event.ps.PrinterName) : (m_Item.PrinterProfile.printerName));
				List<Tuple<string, int>> paperSources, paperSizes;
				InvokeMethod(m_Item, out paperSources, out paperSizes);
				string category = "Common settings";
				var items = SelectMethod(this, m_Item, category, paperSources, paperSizes);
				Pg_pg.ShowSearchPanel = false;
				Pg_pg.FromList(items);
				// Each default entry passes the global value as both its value and its default, so
				// after a reset the grid shows exactly the global settings.
				m_DefaultItems = new Utils.Controls.PropertyItemList();
				m_DefaultItems.AddLongUpDown(category, "ItemSeparateSettings", "Copies", T._("Copies"), m_Advisor.m_Event.ps.copies, m_Advisor.m_Event.ps.copies);
				m_DefaultItems.AddListBox(category, "ItemSeparateSettings", "DuplexMode", T._("Duplex mode"), (int)m_Advisor.m_Event.ps.duplexMode, (int)m_Advisor.m_Event.ps.duplexMode, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
				m_DefaultItems.AddListBox(category, "ItemSeparateSettings", "PageOrientation", T._("Page orientation"), (int)m_Advisor.m_Event.ps.pageOrientation, (int)m_Advisor.m_Event.ps.pageOrientation, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
				m_DefaultItems.AddPageRangePicker(category, "ItemSeparateSettings", "PageRange", T._("Page range"), m_Advisor.m_Event.pageRange, m_Advisor.m_Event.pageRange);
				m_DefaultItems.AddListBox(category, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)m_Advisor.m_Event.ps.paperSourceForDocument, (int)m_Advisor.m_Event.ps.paperSourceForDocument, paperSources);
				List<Tuple<string, int>> trays = ToTupleList(m_Advisor.m_Event.ps.trayIdForPages);
				m_DefaultItems.AddStringListMixedWithComboBox(category, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), trays, trays, paperSources);
				m_DefaultItems.AddListBox(category, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)m_Advisor.m_Event.ps.paperSizeID, (int)m_Advisor.m_Event.ps.paperSizeID, paperSizes);
				// The scale entry uses a fresh INI and the enum's default value, not the global
				// scale mode that SelectMethod uses as its default.
				IniFile scaleIni = new IniFile();
				m_DefaultItems.AddCustomDialogPicker(category, "ItemSeparateSettings", "ScaleMode", T._("Scale mode"), new TaskProcessor.Communicator.ScaleMode_CustomDialogData(ref scaleIni, "ItemSeparateSettings", "ScaleMode", "ZoomLevel", default(ScaleMode)));
				m_DefaultItems.AddListBox(category, "ItemSeparateSettings", "ColorMode", T._("Color mode"), (int)m_Advisor.m_Event.ps.colorMode, (int)m_Advisor.m_Event.ps.colorMode, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
				m_DefaultItems.AddString(category, "ItemSeparateSettings", "CustomText", T._("Custom text"), "");
				category = T._("Watermarking");
				string section = "ItemSeparateSettings.AdditionalWatermarks";
				// The "---" entry carries -1, outside the 0 to 3 range of the other choices. This
				// list matches the one in SelectMethod so the values read back on OK line up.
				m_DefaultItems.AddListBox(category, section, "AdditionalWatermarkMode", T._("Watermark source"), 0, 0, new List<Tuple<string, int>>(5){
					new Tuple<string, int>(T._("From \"Print Conductor Settings > Watermarks\""), 0),
					new Tuple<string, int>(T._("Additional watermarks only"), 1),
					new Tuple<string, int>(T._("Use both sources"), 2),
					new Tuple<string, int>("---", -1),
					new Tuple<string, int>(T._("Disable all watermarks"), 3)
				});
				// An empty watermark list serves as the default, so a reset removes any additional
				// watermarks the item had.
				Utils.Controls.Tp_DataStructExtender.Set(new Tp_WatermarkList(), m_DefaultItems, category, section, "", m_DesignIni);
				Utils.Controls.Tp_DataStructExtender.Set(m_Advisor.m_Event.ps.pagesCollage, m_DefaultItems, T._("Multiple pages per sheet"), "ItemSeparateSettings.PagesCollage", "", m_DesignIni);
				// Passing this dialog wires the printer-change callback into the default list as
				// well, so it keeps working after a reset.
				AddPrinterProfilePicker(this, m_Advisor.m_Event.DefineValue(), "ItemSeparateSettings", m_DefaultItems);
			}
			catch (Exception ex)
			{
				((IXLogger)(Application.Current as PrintConductor.Schemes.IssuerStatusSchema)._QueueStrategy).Error(ex.ToString());
			}
		}
		/// <summary>
		/// A null allowed-field set shows every field; otherwise only fields whose enum value is in
		/// the set are added. Each field gets the item's value plus the global value as its
		/// default. When dialog is null, no printer-change callback is attached.
		/// </summary>
		internal static Utils.Controls.PropertyItemList SelectMethod(StubWrapperStructBuilder dialog, PrintConductor.Common.VisitorWrapper entry, string category, List<Tuple<string, int>> paperSources, List<Tuple<string, int>> paperSizes)
		{
			Advisor advisor = Application.Current.MainWindow as Advisor;
			
			var allowedFields = ((Application.Current as PrintConductor.Schemes.IssuerStatusSchema)._InvocationStrategy.databaseStrategy);
			var list = new Utils.Controls.PropertyItemList();
		
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.Copies)))
				list.AddLongUpDown(category, "ItemSeparateSettings", "Copies", T._("Copies"), entry.VerifyReg(), advisor.m_Event.ps.copies);

			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.DuplexMode)))
				list.AddListBox(category, "ItemSeparateSettings", "DuplexMode", T._("Duplex mode"), (int)entry.ResolveReg(), (int)advisor.m_Event.ps.duplexMode, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PageOrientation)))
				list.AddListBox(category, "ItemSeparateSettings", "PageOrientation", T._("Page orientation"), (int)entry.StopReg(), (int)advisor.m_Event.ps.pageOrientation, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PageRange)))
				list.AddPageRangePicker(category, "ItemSeparateSettings", "PageRange", T._("Page range"), entry.MapReg(), advisor.m_Event.pageRange);
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PaperSource)))
				list.AddListBox(category, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)entry.ResetReg(), (int)advisor.m_Event.ps.paperSourceForDocument, paperSources);
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.TrayIdForPages)))
				list.AddStringListMixedWithComboBox(category, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), ToTupleList(entry.TrayIdForPages), ToTupleList(advisor.m_Event.ps.trayIdForPages), paperSources);
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PaperSize)))
				list.AddListBox(category, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)entry.UpdateReg(), (int)advisor.m_Event.ps.paperSizeID, paperSizes);
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.ScaleMode)))
				list.AddCustomDialogPicker(category, "ItemSeparateSettings", "ScaleMode", T._("Scale mode"), new TaskProcessor.Communicator.ScaleMode_CustomDialogData("ItemSeparateSettings", "ScaleMode", "ZoomLevel", entry.StartReg(), entry.PublishReg(), advisor.m_Event.ps.scaleMode));
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.ColorMode)))
				list.AddListBox(category, "ItemSeparateSettings", "ColorMode", T._("Color mode"), (int)entry.InterruptReg(), (int)advisor.m_Event.ps.colorMode, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));

			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.CustomText)))
				list.AddString(category, "ItemSeparateSettings", "CustomText", T._("Custom text"), entry.ItemCustomText);
			// These mapping fields are added whenever mappings exist and are not filtered by the
			// allowed-field set.
			List<int> ids = advisor.ListMapping();
			if (!ids.IsNullOrEmpty())
			{
				foreach (int num in ids)
				{
					string format = string.Format(T._("Custom text {0}"), num);
					PrintConductor.Classes.Mapping mapping = advisor.ManageMapping(num);
					// Example: for mapping 2 with interpreter "Invoice", the label becomes "Custom
					// text 2 (Invoice)" and the key "CustomText_2". The comparison uses the
					// untranslated text, so an interpreter equal to that default adds no suffix.
					if (mapping != null && mapping.interpreter != string.Format("Custom text {0}", num))
					{
						format = format + " (" + mapping.interpreter + ")";
					}
					list.AddString(category, "ItemSeparateSettings", "CustomText" + string.Format("_{0}", num), format, entry.PostSingleton(num));
				}
			}
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.AdditionalWatermarkMode)))
			{
				string cat = T._("Watermarking");
				string text = "ItemSeparateSettings.AdditionalWatermarks";
				list.AddListBox(cat, text, "AdditionalWatermarkMode", T._("Watermark source"), (int)entry.AdditionalWatermarkMode, 0, new List<Tuple<string, int>>(5){
						new Tuple<string, int>(T._("From \"Print Conductor Settings > Watermarks\""), 0),
						new Tuple<string, int>(T._("Additional watermarks only"), 1),
						new Tuple<string, int>(T._("Use both sources"), 2),
						new Tuple<string, int>("---", -1),
						new Tuple<string, int>(T._("Disable all watermarks"), 3)
					});
				// Gives the item an empty list so the editor has an object to bind to. The change
				// stays on the item even if the dialog is cancelled.
				if (entry.AdditionalWatermarks == null)
				{
					entry.AdditionalWatermarks = new Tp_WatermarkList();
				}
				Utils.Controls.Tp_DataStructExtender.Set(entry.AdditionalWatermarks, list, cat, text, "", m_DesignIni);
			}
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PagesCollage)))
				Utils.Controls.Tp_DataStructExtender.Set(entry.PagesCollage, list, T._("Multiple pages per sheet"), "ItemSeparateSettings.PagesCollage", "", m_DesignIni);
			if (allowedFields == null || allowedFields.Contains((int)(PrintConductor.Definitions.WriterStrategy.Enum0.PrinterProfile)))
			{
				// An item with no profile shows the global profile, so the picker always starts
				// with a printer.
				AddPrinterProfilePicker(dialog, entry.PrinterProfile.IsNullOrEmpty() ? (advisor.m_Event.DefineValue()) : entry.PrinterProfile, "ItemSeparateSettings", list);
			}
			return list;
		}
		/// <summary>
		/// Each new field replaces the grid item with the same Name. Fields missing from the grid,
		/// for example ones excluded by the allowed-field set, stay missing. The printer name is
		/// updated even when the grid's item list cannot be fetched.
		/// </summary>
		private void OnPrinterSelected(string value)
		{
			if (value == m_PrinterName)
			{
				return;
			}
			List<Utils.Controls.ItemBase> items;
			if (Pg_pg.TryGetItemsList(out items))
			{
				foreach (var newItem in AddMethod(value, "Common settings"))
				{
					int num = items.FindIndex((Utils.Controls.ItemBase x) => x.Name == newItem.Name);
					if (num != -1)
					{
						items[num] = newItem;
					}
				}
				Pg_pg.FromList(items);
			}
			m_PrinterName = value;
		}
		/// <summary>
		/// Builds the paper source, per-page tray and paper size fields for the named printer from
		/// a renamed clone of the global settings. Values and defaults both come from that clone,
		/// so the item's own choices for these fields are replaced. The attr argument is used as
		/// the category.
		/// </summary>
		public Utils.Controls.PropertyItemList AddMethod(string value, string attr)
		{
			var settings = m_Advisor.m_Event.ps.Clone();
			settings.PrinterName = value;
			var paperSources = settings.PaperSources.Dict2IniUIList(-3);
			var paperSizes = settings.PaperSizes.Dict2IniUIList();
			var list = new Utils.Controls.PropertyItemList();
			list.AddListBox(attr, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)settings.paperSourceForDocument, (int)settings.paperSourceForDocument, paperSources);
			var trays = ToTupleList(settings.trayIdForPages);
			list.AddStringListMixedWithComboBox(attr, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), trays, trays, paperSources);
			list.AddListBox(attr, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)settings.paperSizeID, (int)settings.paperSizeID, paperSizes);
			return list;
		}
		/// <summary>
		/// Writes the profile into an INI under "&lt;section&gt;.PrinterProfile" and adds a picker
		/// that edits that INI. Its key is empty, so on OK the profile is read back from that whole
		/// section.
		/// </summary>
		private static void AddPrinterProfilePicker(StubWrapperStructBuilder dialog, TaskProcessor.Communicator.Tp_PrinterProfile profile, string section, Utils.Controls.PropertyItemList list)
		{
			string text = T._("Printer and its properties");
			string text2 = section + ".PrinterProfile";
			IniFile ini = new IniFile();
			profile.Set(ini, text2, null);
			if (dialog != null)
			{
				// The callback is stored in the picker's INI under OnFinishedOk, which is how a
				// printer chosen in the picker reaches OnPrinterSelected.
				ini.SetValue(text2, "OnFinishedOk", (Action<string>)dialog.OnPrinterSelected);
			}
			list.AddCustomDialogPicker(text, text2, "", T._("Apply printer profile"), new TaskProcessor.Communicator.CustomDialogData<Utils.Controls.PrinterAndItsProperties_PickerControl>(ref ini, text2, null));
		}
		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				IniFile ini = Pg_pg.ToIni();
				// If the grid returns no INI, nothing is written, yet the dialog still closes with
				// DialogResult true.
				if (ini != null)
				{
					// Each read falls back to the matching global value when its key is absent, so
					// hidden fields end up with the global setting.
					m_Item.ComputeReg(ini.GetInt("ItemSeparateSettings", "Copies", m_Advisor.m_Event.ps.copies));
					m_Item.RegisterReg((DuplexMode)ini.GetInt("ItemSeparateSettings", "DuplexMode", (int)m_Advisor.m_Event.ps.duplexMode));
					m_Item.CancelReg((PageOrientation)ini.GetInt("ItemSeparateSettings", "PageOrientation", (int)m_Advisor.m_Event.ps.pageOrientation));
					m_Item.CalculateReg(ini.GetString("ItemSeparateSettings", "PageRange", m_Advisor.m_Event.pageRange));
					m_Item.SetReg((SourceTrayId)ini.GetInt("ItemSeparateSettings", "SourceTrayID", (int)m_Advisor.m_Event.ps.paperSourceForDocument));
					m_Item.TrayIdForPages = ini.Get_StringIntPairsDict("ItemSeparateSettings", "TrayIdForPages", new Dictionary<string, int>(m_Advisor.m_Event.ps.trayIdForPages));
					// Unlike the other fields, a missing paper size falls back to -2 rather than
					// to the global paper size.
					m_Item.TestReg((PaperSizeId)ini.GetInt("ItemSeparateSettings", "PaperSizeID", -2));
					m_Item.LoginReg((ScaleMode)ini.GetInt("ItemSeparateSettings", "ScaleMode", (int)m_Advisor.m_Event.ps.scaleMode));
					m_Item.GetReg(ini.GetInt("ItemSeparateSettings", "ZoomLevel", m_Advisor.m_Event.ps.zoomPercent));
					m_Item.ReadReg((PrinterColorMode)ini.GetInt("ItemSeparateSettings", "ColorMode", (int)m_Advisor.m_Event.ps.colorMode));
					m_Item.ItemCustomText = ini.GetString("ItemSeparateSettings", "CustomText", "");
					m_Item.FillSingleton();
					List<int> ids = m_Advisor.ListMapping();
					if (!ids.IsNullOrEmpty())
					{
						foreach (int num in ids)
						{
							// Reads back the "CustomText_{num}" keys that SelectMethod created for
							// the same mapping ids.
							m_Item.PrepareSingleton(num, ini.GetString("ItemSeparateSettings", "CustomText" + string.Format("_{0}", num), ""));
						}
					}
					m_Item.AdditionalWatermarkMode = (PrintConductor.Classes.ConfigMethodClass.ComposerWrapperStructBuilder)ini.GetInt("ItemSeparateSettings.AdditionalWatermarks", "AdditionalWatermarkMode", 0);
					m_Item.AdditionalWatermarks = Tp_WatermarkList.FromIni(ini, "ItemSeparateSettings.AdditionalWatermarks", null);
					m_Item.PagesCollage = Tp_PagesCollage.FromIni(ini, "ItemSeparateSettings.PagesCollage", "");
					m_Item.PrinterProfile = Tp_PrinterProfile.FromIni(ini, "ItemSeparateSettings.PrinterProfile", null);
					Tp_PrinterProfile defaultProfile = m_Advisor.m_Event.DefineValue();
					// A profile equal to the global default is cleared, so the item keeps
					// following the global profile if that later changes.
					if (m_Item.PrinterProfile.Equals(ref defaultProfile))
					{
						m_Item.PrinterProfile = null;
					}
					if (m_Item.methodStrategy.IsDefault())
					{
						m_Item.methodStrategy = null;
					}
				}
			}
			catch (Exception ex)
			{
				((IXLogger)(Application.Current as PrintConductor.Schemes.IssuerStatusSchema)._QueueStrategy).Error(ex.ToString());
				return;
			}
			// An exception while writing the settings back is logged and the dialog stays open,
			// so it only closes with DialogResult true after a complete write.
			DialogResult = true;
			Close();
		}
		private void Cancel_btn_Click(object sender, RoutedEventArgs e)
		{
			// DialogResult stays unset, so ShowDialog returns false and the grid's edits are
			// dropped.
			Close();
		}
		/// <summary>
		/// Reset only reloads the grid from the default list; the item is left untouched until OK
		/// is pressed.
		/// </summary>
		private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
		{
			if (RichMsgBox.Result.Yes == RichMsgBox.Show(string.Format(T._("This will discard individual settings for selected item(s).\n{0} Settings will be used instead.\n\nClick \"Yes\" to proceed."), "Print Conductor"), T._("Warning"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Exclamation))
			{
				Pg_pg.FromList(m_DefaultItems);
			}
		}
		private void Help_btn_Click(object sender, RoutedEventArgs e)
		{
			// Opens the help target that the application returns for "help" through the shell.
			Win32.ShellExecute((Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ReflectValue("help"));
		}
	}
}
