/*
 * Edits per-item print settings stored in an AccountContainer through the property grid Pg_pg. On
 * load it works out which printer the item uses and builds paper source and paper size choice
 * lists for that printer. It then fills the grid with the item's own values, using the main
 * window's print settings as each row's default. It also builds a separate set of rows from the
 * main settings alone, which the reset button loads. Picking a different printer profile rebuilds
 * only the printer-dependent rows, and OK reads the grid back as an ini and writes every value
 * into the AccountContainer.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using PrintConductor.Messages;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Consumers
{
    /// <summary>
    /// Interaction logic for ItemSeparateSettings_Dialog.xaml
    /// </summary>
    public partial class IssuerContainer : Window
    {
        #region Private Fields

        /// <summary>
        /// Rows that take both value and default from the main window's print settings; the reset
        /// button loads them into the grid. They are built in Window_Loaded and stay null until
        /// then.
        /// </summary>
        private PropertyItemList m_DefaultItems;
        /// <summary>
        /// The item configuration being edited; Ok_btn_Click writes the grid values back into it.
        /// </summary>
        private readonly AccountContainer m_Config;
        private readonly TaskMessage m_MainWindow;
        /// <summary>
        /// Printer whose paper source and size lists the grid currently shows.
        /// OnPrinterProfileChanged compares the picked printer against it, so rows are rebuilt only
        /// when the printer really changes.
        /// </summary>
        private string m_CurrentPrinter;

        /// <summary>
        /// Shared by every instance of the dialog and created on the first construction with the
        /// ForOneDocument flag set. It is passed to each PagesCollage.Set call.
        /// </summary>
        static IniFile s_DialogDesign;

        #endregion .Private Fields

        /// <summary>
        /// Create an instance of ItemSeparateSettings_Dialog
        /// </summary>
        /// <param name="reference">Document configuration</param>
        public IssuerContainer(AccountContainer reference, bool istoken)
        {
            // The main window supplies the global print settings used as defaults everywhere in
            // this dialog. The "as" cast gives null if the main window is of another type.
            m_MainWindow = Application.Current.MainWindow as TaskMessage;
            m_Config = reference;
            // istoken picks the title: true for a selection of items, false for a single item.
            Title = istoken ? T._("Settings for selected items") : T._("Item settings");
            (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
            ResetToDefault_btn.Content = string.Format(T._("Use {0} Settings"), "Print Conductor");

            // Lazy one-time creation, so later dialogs reuse the same design ini.
            if (s_DialogDesign == null)
            {
                s_DialogDesign = new IniFile();
                s_DialogDesign.SetBool("DialogDesign", "ForOneDocument", true);
            }
        }

        /// <summary>
        /// Copies dictionary entries into key/value tuples in enumeration order, the shape the
        /// tray-for-pages editor takes. An empty dictionary gives an empty list.
        /// </summary>
        private static List<Tuple<string, int>> ToTupleList(Dictionary<string, int> info)
        {
            var result = new List<Tuple<string, int>>();
            foreach (var item in info)
            {
                result.Add(new Tuple<string, int>(item.Key, item.Value));
            }

            return result;
        }

        /// <summary>
        /// Uses the item's own profile printer when one is set and the main window's printer
        /// otherwise. If that is the main printer, both lists come straight from the main print
        /// settings. For any other printer, a clone of the main settings is given that printer's
        /// name and supplies the lists.
        /// </summary>
        internal static void ListBase(AccountContainer config, out List<Tuple<string, int>> selection, out List<Tuple<string, int>> control)
        {
            var m = Application.Current.MainWindow as TaskMessage;
            var printer = config.PrinterProfile.IsNullOrEmpty() ? m.m_Object.ps.PrinterName : config.PrinterProfile.printerName;
            if (printer == m.m_Object.ps.PrinterName)
            {
                selection = m.m_Object.ps.PaperSources.Dict2IniUIList(-3);
                control = m.m_Object.ps.PaperSizes.Dict2IniUIList();
            }
            else
            {
                var ps = m.m_Object.ps.Clone();
                ps.PrinterName = printer;
                selection = ps.PaperSources.Dict2IniUIList(-3);
                control = ps.PaperSizes.Dict2IniUIList();
            }
        }

        #region Events
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same printer rule as ListBase, remembered so that a later profile change can be
                // compared against it.
                m_CurrentPrinter = m_Config.PrinterProfile.IsNullOrEmpty() ? m_MainWindow.m_Object.ps.PrinterName : m_Config.PrinterProfile.printerName;
                List<Tuple<string, int>> selection, control;

                ListBase(m_Config, out selection, out control);
                var cat = "Common settings";

                // Editable rows: values come from the item, defaults from the main print settings.
                var res = ManageBase(this, m_Config, cat, selection, control);
                Pg_pg.ShowSearchPanel = false;
                Pg_pg.FromList(res);

                // These reset rows mirror ManageBase, but both value and default come from the
                // main settings. They include every row whatever the allowed-settings filter says,
                // and they leave out the per-page custom texts.
                m_DefaultItems = new PropertyItemList();
                m_DefaultItems.AddLongUpDown(cat, "ItemSeparateSettings", "Copies", T._("Copies"), m_MainWindow.m_Object.ps.copies, m_MainWindow.m_Object.ps.copies, 1, int.MaxValue, 1, "");
                m_DefaultItems.AddListBox(cat, "ItemSeparateSettings", "DuplexMode", T._("Duplex mode"), (int)m_MainWindow.m_Object.ps.duplexMode, (int)m_MainWindow.m_Object.ps.duplexMode, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
                m_DefaultItems.AddListBox(cat, "ItemSeparateSettings", "PageOrientation", T._("Page orientation"), (int)m_MainWindow.m_Object.ps.pageOrientation, (int)m_MainWindow.m_Object.ps.pageOrientation, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
                m_DefaultItems.AddPageRangePicker(cat, "ItemSeparateSettings", "PageRange", T._("Page range"), ((TaskInvoker)m_MainWindow.m_Object).pageRange, ((TaskInvoker)m_MainWindow.m_Object).pageRange);
                m_DefaultItems.AddListBox(cat, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)m_MainWindow.m_Object.ps.paperSourceForDocument, (int)m_MainWindow.m_Object.ps.paperSourceForDocument, selection);
                // The same list serves as both the value and the default of the tray-per-page row.
                var c = ToTupleList(m_MainWindow.m_Object.ps.trayIdForPages);
                m_DefaultItems.AddStringListMixedWithComboBox(cat, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), c, c, selection);
                m_DefaultItems.AddListBox(cat, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)m_MainWindow.m_Object.ps.paperSizeID, (int)m_MainWindow.m_Object.ps.paperSizeID, control);
                m_DefaultItems.AddCustomDialogPicker(cat, "ItemSeparateSettings", "ScaleMode", T._("Scale mode"), new ScaleMode_CustomDialogData("ItemSeparateSettings", "ScaleMode", "ZoomLevel", ScaleMode.FitPageSize, ScaleMode.Zoom, m_MainWindow.m_Object.ps.scaleMode));
                m_DefaultItems.AddListBox(cat, "ItemSeparateSettings", "ColorMode", T._("Color mode"), (int)m_MainWindow.m_Object.ps.colorMode, (int)m_MainWindow.m_Object.ps.colorMode, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
                m_DefaultItems.AddString(cat, "ItemSeparateSettings", "CustomText", T._("Custom text"), "");
                m_MainWindow.m_Object.ps.pagesCollage.Set(m_DefaultItems, T._("Multiple pages per sheet"), "ItemSeparateSettings.PagesCollage", "", s_DialogDesign);
                // Passing this wires the profile picker to OnPrinterProfileChanged.
                AddPrinterProfile(this, m_MainWindow.m_Object.StartProperty(), "ItemSeparateSettings", m_DefaultItems);
            }
            catch (Exception exception)
            {
                ((IXLogger)(Application.Current as RequestModelVisitor).contextComparator).Error(exception.ToString());
            }
        }
        #endregion .Events
        /// <summary>
        /// Builds the grid rows for item attr in category role. A row is added only when its
        /// setting is allowed, and a null allowed list permits every setting. Values come from
        /// attr, and defaults come from the main print settings. cont2 and ord3 are the paper
        /// source and paper size choices produced by ListBase. item may be null, in which case the
        /// printer profile row gets no change callback.
        /// </summary>
        internal static PropertyItemList ManageBase(IssuerContainer item, AccountContainer attr, string role, List<Tuple<string, int>> cont2, List<Tuple<string, int>> ord3)
        {
            var m = Application.Current.MainWindow as TaskMessage;
            // Captured for the local IsAllowed function at the end of this method.
            var allowedSettings = (Application.Current as RequestModelVisitor).m_RoleComparator.paramsComparator;
            PropertyItemList property = new PropertyItemList();
            if (IsAllowed(HelperComparator.OLEROLE.Copies))
            {
                property.AddLongUpDown(role, "ItemSeparateSettings", "Copies", T._("Copies"), attr.DefineAlgo(), m.m_Object.ps.copies, 1, int.MaxValue, 1, null);
            }

            if (IsAllowed(HelperComparator.OLEROLE.DuplexMode))
            {
                property.AddListBox(role, "ItemSeparateSettings", "DuplexMode", T._("Duplex mode"), (int)attr.VisitAlgo(), (int)m.m_Object.ps.duplexMode, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
            }

            if (IsAllowed(HelperComparator.OLEROLE.PageOrientation))
            {
                property.AddListBox(role, "ItemSeparateSettings", "PageOrientation", T._("Page orientation"), (int)attr.CheckAlgo(), (int)m.m_Object.ps.pageOrientation, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
            }

            if (IsAllowed(HelperComparator.OLEROLE.PageRange))
            {
                property.AddPageRangePicker(role, "ItemSeparateSettings", "PageRange", T._("Page range"), attr.MapAlgo(), ((TaskInvoker)m.m_Object).pageRange);
            }

            if (IsAllowed(HelperComparator.OLEROLE.PaperSource))
            {
                property.AddListBox(role, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)attr.MoveAlgo(), (int)m.m_Object.ps.paperSourceForDocument, cont2);
            }

            if (IsAllowed(HelperComparator.OLEROLE.TrayIdForPages))
            {
                property.AddStringListMixedWithComboBox(role, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), ToTupleList(attr.TrayIdForPages), ToTupleList(m.m_Object.ps.trayIdForPages), cont2);
            }

            if (IsAllowed(HelperComparator.OLEROLE.PaperSize))
            {
                property.AddListBox(role, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)attr.DisableAlgo(), (int)m.m_Object.ps.paperSizeID, ord3);
            }

            if (IsAllowed(HelperComparator.OLEROLE.ScaleMode))
            {
                property.AddCustomDialogPicker(role, "ItemSeparateSettings", "ScaleMode", T._("Scale mode"), new ScaleMode_CustomDialogData("ItemSeparateSettings", "ScaleMode", "ZoomLevel", attr.ResolveAlgo(), attr.DeleteAlgo(), m.m_Object.ps.scaleMode));
            }

            if (IsAllowed(HelperComparator.OLEROLE.ColorMode))
            {
                property.AddListBox(role, "ItemSeparateSettings", "ColorMode", T._("Color mode"), (int)attr.CollectAlgo(), (int)m.m_Object.ps.colorMode, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
            }

            if (IsAllowed(HelperComparator.OLEROLE.CustomText))
            {
                property.AddString(role, "ItemSeparateSettings", "CustomText", T._("Custom text"), attr.ItemCustomText);
            }

            // Adds one extra custom text row per index the main window returns. Each row uses the
            // key "CustomText_N", the same key Ok_btn_Click reads back.
            List<int> indexes = m.ConnectThread();
            if (!indexes.IsNullOrEmpty())
            {
                foreach (var page in indexes)
                {
                    string text = string.Format(T._("Custom text {0}"), page);
                    var element = m.ExcludeThread(page);
                    // If the element's name differs from the untranslated "Custom text N", it is
                    // appended to the label. For example, page 2 with the name "Footer" is
                    // labelled "Custom text 2 (Footer)".
                    if (element != null && element.@base != string.Format("Custom text {0}", page))
                    {
                        text = text + " (" + element.@base + ")";
                    }

                    property.AddString(role, "ItemSeparateSettings", "CustomText" + string.Format("_{0}", (page)), text, attr.InsertException(page));
                }
            }

            if (IsAllowed(HelperComparator.OLEROLE.PageLayout))
            {
                attr.PagesCollage.Set(property, T._("Multiple pages per sheet"), "ItemSeparateSettings.PagesCollage", "", s_DialogDesign);
            }

            if (IsAllowed(HelperComparator.OLEROLE.PrinterProfile))
            {
                // An item without its own profile shows the main default profile.
                AddPrinterProfile(item, attr.PrinterProfile.IsNullOrEmpty() ? m.m_Object.StartProperty() : attr.PrinterProfile, "ItemSeparateSettings", property);
            }

            return property;

            bool IsAllowed(HelperComparator.OLEROLE key)
            {
                return allowedSettings == null || allowedSettings.Contains((int)key);
            }
        }

        /// <summary>
        /// Called by the profile picker with the chosen printer name. Rows for paper source, tray
        /// per page and paper size are swapped by name for rows built for the new printer, so
        /// earlier choices in those rows fall back to that printer's defaults. Rows absent from the
        /// grid, such as those filtered out in ManageBase, are not added.
        /// </summary>
        private void OnPrinterProfileChanged(string info)
        {
            if (info == m_CurrentPrinter)
            {
                return;
            }
            if (Pg_pg.TryGetItemsList(out var items))
            {
                foreach (var item in InterruptBase(info, "Common settings"))
                {
                    // Matches by row name; -1 means the grid has no such row.
                    int idx = items.FindIndex(x => x.Name == item.Name);
                    if (idx != -1)
                    {
                        items[idx] = item;
                    }
                }

                Pg_pg.FromList(items);
            }

            // Updated even when the grid items could not be read.
            m_CurrentPrinter = info;
        }

        /// <summary>
        /// Builds the three printer-dependent rows for printer task in category cont. It uses a
        /// clone of the main print settings renamed to that printer, and each row's value and
        /// default are that printer's current setting.
        /// </summary>
        public PropertyItemList InterruptBase(string task, string cont)
        {
            var ps = m_MainWindow.m_Object.ps.Clone();
            ps.PrinterName = task;
            var selection = ps.PaperSources.Dict2IniUIList(-3);
            var control = ps.PaperSizes.Dict2IniUIList();
            PropertyItemList property = new PropertyItemList();
            property.AddListBox(cont, "ItemSeparateSettings", "SourceTrayID", T._("Paper source"), (int)ps.paperSourceForDocument, (int)ps.paperSourceForDocument, selection);
            var c = ToTupleList(ps.trayIdForPages);
            property.AddStringListMixedWithComboBox(cont, "ItemSeparateSettings", "TrayIdForPages", T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"), c, c, selection);
            property.AddListBox(cont, "ItemSeparateSettings", "PaperSizeID", T._("Paper size"), (int)ps.paperSizeID, (int)ps.paperSizeID, control);
            return property;
        }

        /// <summary>
        /// Serialises the profile into a fresh ini under the section util + ".PrinterProfile" and
        /// adds it as a picker row on its own tab. When a dialog v is given, its
        /// OnPrinterProfileChanged is stored under OnFinishedOk so the picker can report the chosen
        /// printer.
        /// </summary>
        private static void AddPrinterProfile(IssuerContainer v, Tp_PrinterProfile ivk, string util, PropertyItemList item2)
        {
            var tab = T._("Printer and its properties");
            var nm = util + ".PrinterProfile";
            IniFile item = new IniFile();
            ivk.Set(item, nm);
            if (v != null)
            {
                item.SetValue(nm, "OnFinishedOk", new Action<string>(v.OnPrinterProfileChanged));
            }
            item2.AddCustomDialogPicker(tab, nm, "", T._("Apply printer profile"), new CustomDialogData<PrinterAndItsProperties_PickerControl>(ref item, nm));
        }

        #region Events
        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null result skips every write, but the dialog still closes with a true result.
                var res = Pg_pg.ToIni();
                if (res != null)
                {
                    // Each missing key falls back to the main print settings, for example when the
                    // allowed-settings filter hid that row. Paper size alone falls back to -2.
                    m_Config.CloneAlgo(res.GetInt("ItemSeparateSettings", "Copies", m_MainWindow.m_Object.ps.copies));
                    m_Config.RegisterAlgo((DuplexMode)res.GetInt("ItemSeparateSettings", "DuplexMode", (int)m_MainWindow.m_Object.ps.duplexMode));
                    m_Config.StopAlgo((PageOrientation)res.GetInt("ItemSeparateSettings", "PageOrientation", (int)m_MainWindow.m_Object.ps.pageOrientation));
                    m_Config.LogoutAlgo(res.GetString("ItemSeparateSettings", "PageRange", ((TaskInvoker)m_MainWindow.m_Object).pageRange));
                    m_Config.RunAlgo((SourceTrayId)res.GetInt("ItemSeparateSettings", "SourceTrayID", (int)m_MainWindow.m_Object.ps.paperSourceForDocument));
                    m_Config.TrayIdForPages = res.Get_StringIntPairsDict("ItemSeparateSettings", "TrayIdForPages", new Dictionary<string, int>(m_MainWindow.m_Object.ps.trayIdForPages));
                    m_Config.AssetAlgo((PaperSizeId)res.GetInt("ItemSeparateSettings", "PaperSizeID", -2));
                    m_Config.CreateAlgo((ScaleMode)res.GetInt("ItemSeparateSettings", "ScaleMode", (int)m_MainWindow.m_Object.ps.scaleMode));
                    m_Config.WriteAlgo(res.GetInt("ItemSeparateSettings", "ZoomLevel", m_MainWindow.m_Object.ps.zoomPercent));
                    m_Config.InvokeAlgo((PrinterColorMode)res.GetInt("ItemSeparateSettings", "ColorMode", (int)m_MainWindow.m_Object.ps.colorMode));
                    m_Config.ItemCustomText = res.GetString("ItemSeparateSettings", "CustomText", "");
                    // Runs before the per-page loop, which then stores each page's text from its
                    // "CustomText_N" key, or an empty string when the key is missing.
                    m_Config.QueryException();
                    List<int> indexes = m_MainWindow.ConnectThread();
                    if (!indexes.IsNullOrEmpty())
                    {
                        foreach (var page in indexes)
                        {
                            m_Config.CustomizeException(page, res.GetString("ItemSeparateSettings", "CustomText" + string.Format("_{0}", (page)), ""));
                        }
                    }

                    m_Config.PagesCollage = Tp_PagesCollage.FromIni(res, "ItemSeparateSettings.PagesCollage", "");
                    m_Config.PrinterProfile = Tp_PrinterProfile.FromIni(res, "ItemSeparateSettings.PrinterProfile");
                    var defaultProfile = m_MainWindow.m_Object.StartProperty();
                    // A profile equal to the main default is stored as null, so the item follows
                    // the main setting instead of holding a copy.
                    if (m_Config.PrinterProfile.Equals(ref defaultProfile))
                    {
                        m_Config.PrinterProfile = null;
                    }

                    // Likewise, a writerContainer in its default state is stored as null.
                    if (m_Config.writerContainer.IsDefault())
                    {
                        m_Config.writerContainer = null;
                    }
                }
            }
            catch
            {
            }

            // Reached even when the block above threw, because the catch ignores every exception.
            DialogResult = true;
            Close();
        }

        private void Cancel_btn_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false, and m_Config is
            // not written.
            Close();
        }

        private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
        {
            // Only the grid is reset; m_Config changes only if the user then presses OK.
            if (RichMsgBox.Result.Yes == RichMsgBox.Show(string.Format(T._("This will discard individual settings for selected item(s).\n{0} Settings will be used instead.\n\nClick \"Yes\" to proceed."), "Print Conductor"), T._("Warning"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Exclamation))
            {
                Pg_pg.FromList(m_DefaultItems);
            }
        }

        private void Help_btn_Click(object sender, RoutedEventArgs e)
        {
            // Opens the help link that the application returns for the "help" key.
            Win32.ShellExecute((Application.Current as RequestModelVisitor).RevertProperty("help"));
        }
        #endregion .Events
    }
}
