/*
 * Builds an HTML report of a finished print run from the printed items in m_Manager and the failed
 * items in m_Rules, then either shows it in a dialog or converts it to a PDF file. FindStatus
 * picks one of three HTML builders by the report kind set on the main window's creator and stores
 * the result in m_Process. DestroyStatus then displays m_Process in a WebBrowser, while
 * RevertStatus and the save handler pass it to ChangeMethod, which writes it to a temporary HTML
 * file and runs the converter. m_Manager must be set before either entry point is called, or every
 * builder returns false and no report is made.
 */
using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.Linq;
using System.Globalization;
using System.Text;
using System.IO;
using System.Net;
using System.Windows.Controls;
using System.Windows;
using Microsoft.Win32;
using PrintConductor;
using PrintConductor.Schemes;
using TaskProcessor.Communicator;
using PrintConductor.Structs;
using PrintConductor.Definitions;
using PrintConductor.Definitions.WriterStrategy;
using Utils;
using Utils.Styles;
using Utils.Localization;
using Utils.Controls;

namespace PrintConductor.Structs
{
    public partial class ClassWrapperStructBuilder : Window
    {
        /// <summary>
        /// Printed items that feed every report; when null, all three builders return false at
        /// once.
        /// </summary>
        internal List<StatisticPrnItem> m_Manager;

        /// <summary>
        /// Items that failed to print; each supplies a path and an rc whose description fills the
        /// error table of the two summary reports, while the per-folder report does not read it.
        /// </summary>
        internal List<StatisticPrnItem> m_Rules;

        /// <summary>
        /// The main window, fetched again at each entry point; the converter, logger, temp folder
        /// and report kind all come through it.
        /// </summary>
        private Advisor container;

        /// <summary>
        /// Created in code each time the handler below runs, not declared in the markup.
        /// </summary>
        private WebBrowser WebBrowser;

        /// <summary>
        /// The report HTML built by FindStatus; rendered in the browser and written to the
        /// temporary file for PDF conversion.
        /// </summary>
        private string m_Process;

        /// <summary>
        /// Builds the default report name from the local time with hyphens instead of colons and
        /// with the invariant culture, so the result is usable as a Windows file name on any
        /// locale.
        /// </summary>
        private string PopMethod()
        {
            return "Report " + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture);
        }

        public ClassWrapperStructBuilder()
        {
        }

        /// <summary>
        /// Entry point for showing the report: it builds the HTML first and, on failure, closes
        /// without ever showing. On success it loads the markup, sets the title, hides Cancel,
        /// relabels OK as Close, then blocks in ShowDialog until the window closes.
        /// </summary>
        public void DestroyStatus()
        {
            if (!FindStatus())
            {
                PatchMethod();
                return;
            }
            container = Application.Current.MainWindow as Advisor;
            // The dialog chrome style is applied only when the version number reported by
            // OSVersionInfo is 12 or higher.
            if((int)Utils.OSVersionInfo.VersionNumber >= 12)
                (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.DialogWindow);
            InitializeComponent();
            Title = T._("Detailed report", "");
            Cancel_btn.Visibility = Visibility.Collapsed;
            Ok_btn.Content = T._("Close", "");
            ShowDialog();
        }

        /// <summary>
        /// Handler that adds a new WebBrowser to row 0 of Right_pnl and renders m_Process from
        /// memory, so the preview needs no file on disk; any exception is logged as an error.
        /// </summary>
        private void CountStatus(object sender, RoutedEventArgs e)
        {
            try
            {
                WebBrowser = new WebBrowser();
                Grid.SetRow(WebBrowser, 0);
                Right_pnl.Children.Add(WebBrowser);
                WebBrowser.NavigateToString(m_Process);
            }
            catch (Exception e2)
            {
                ((IXLogger)container.m_Utils).Error($"Exception: {e2}");
            }
        }

        /// <summary>
        /// Chooses the builder by container.creator.roleImporter: Summary gives names with page
        /// counts, SummaryWithoutPages drops the page counts, and PerFolder lists names grouped by
        /// folder. Any other kind leaves flag false, so the failure is logged and false returned;
        /// the chosen builder overwrites m_Process through its out parameter.
        /// </summary>
        public bool FindStatus()
        {
            container = (Application.Current.MainWindow as Advisor);
            bool flag = false;
            switch (container.creator.roleImporter)
            {
                case ExternalConnectionValues.Summary:
                    flag = AssetMethod(out m_Process);
                    break;
                case ExternalConnectionValues.SummaryWithoutPages:
                    flag = PushMethod(out m_Process);
                    break;
                case ExternalConnectionValues.PerFolder:
                    flag = DefineMethod(out m_Process);
                    break;
            }
            if (!flag)
            {
                container.m_Utils.RunInstance($"Calculate report \"{container.creator.roleImporter}\" failed");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Saves the report as PDF into the folder config without showing the window. An empty
        /// folder shows an alert and returns Pr_DetailedReportMESSAGE_1 before anything is built; a
        /// failed build returns Pr_DetailedReportMESSAGE_4. The finally block runs PatchMethod on
        /// every path through the try, including that second early return.
        /// </summary>
        internal RC RevertStatus(string config)
        {
            container = (Application.Current.MainWindow as Advisor);
            if (config.IsNullOrEmpty())
            {
                string messageInfo = "Please, set the folder for detailed report";
                container.m_Utils.RunInstance(messageInfo);
                RichMsgBox.Show(messageInfo, "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand, null, RichMsgBox.Flags.None);
                return RC.Pr_DetailedReportMESSAGE_1;
            }
            // Stays E_FAIL unless ChangeMethod returns a code; ChangeMethod itself also yields
            // E_FAIL when it catches an exception.
            RC rC = RC.E_FAIL;
            try
            {
                if (!FindStatus())
                {
                    return RC.Pr_DetailedReportMESSAGE_4;
                }
                // The timestamped name from PopMethod becomes the name of the temporary HTML file.
                rC = ChangeMethod(PopMethod(), config);
                if (rC == RC.S_OK)
                {
                    container.m_Utils.AwakeInstance("Detailed report successfully saved to \"" + config + '"');
                }
                else
                {
                    string messageInfo2 = "Save detailed report as PDF failed: " + rC.GetDescription();
                    container.m_Utils.RunInstance(messageInfo2);
                    RichMsgBox.Show(messageInfo2, "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand, null, RichMsgBox.Flags.None);
                }
            }
            finally
            {
                PatchMethod();
            }
            return rC;
        }

        /// <summary>
        /// Loads the markup and closes the window; both entry points use it when the window is
        /// finished with or will not be shown.
        /// </summary>
        private void PatchMethod()
        {
            InitializeComponent();
            Close();
        }

        /// <summary>
        /// Setting DialogResult to true ends the modal ShowDialog call in DestroyStatus with a
        /// positive result.
        /// </summary>
        private void SortMethod(object sender, RoutedEventArgs e)
        {
            base.DialogResult = true;
            Close();
        }

        /// <summary>
        /// Handler that asks for a PDF target, proposing the timestamped name; cancelling, which
        /// gives false or null from ShowDialog, does nothing.
        /// </summary>
        private void VisitMethod(object sender, RoutedEventArgs e)
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog
            {
                Title = T._("Save as PDF", ""),
                Filter = T._("PDF File (*.pdf)|*.pdf|All Files (*.*)|*.*", ""),
                FileName = PopMethod()
            };
            if (saveFileDialog.ShowDialog().GetValueOrDefault())
            {
                container.m_Utils.AwakeInstance("Save report as PDF");
                // Only the chosen name without its extension and its folder are passed on, so a
                // typed extension is dropped.
                RC rC = ChangeMethod(Path.GetFileNameWithoutExtension(saveFileDialog.FileName), Path.GetDirectoryName(saveFileDialog.FileName));
                if (rC == RC.S_OK)
                {
                    // The success message rebuilds the path with .pdf: choosing report.txt in a
                    // folder reports report.pdf in that folder.
                    string messageInfo = Path.GetDirectoryName(saveFileDialog.FileName) + "\\" + Path.GetFileNameWithoutExtension(saveFileDialog.FileName) + ".pdf";
                    container.m_Utils.AwakeInstance("Successfully saved to \"" + messageInfo + '"');
                    RichMsgBox.Show("Successfully saved to \"" + messageInfo + '"', "Information", RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk, null, RichMsgBox.Flags.None);
                }
                else
                {
                    container.m_Utils.RunInstance("Save as PDF error: " + rC.GetDescription());
                    RichMsgBox.Show("Save as PDF error: " + rC.GetDescription(), "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand, null, RichMsgBox.Flags.None);
                }
            }
        }

        /// <summary>
        /// Writes m_Process as UTF-8 to reportName.html in a folder obtained from GetUniqueFolder
        /// under the temp folder, then converts it with the WHTMLToPDF type into folder. For this
        /// one call the converter is set to replace existing files without suffixes and to use no
        /// edit settings, and the previous values are put back afterwards. Exceptions are logged
        /// and leave the result at E_FAIL.
        /// </summary>
        private RC ChangeMethod(string reportName, string folder)
        {
            RC rC = RC.E_FAIL;
            try
            {
                string tempFilepath = (container.m_Event.TempFolderPath.GetUniqueFolder("2pdf", true) + "\\" + reportName) + ".html";
                LongFile.WriteAllText(tempFilepath, m_Process, Encoding.UTF8);
                ExistingFileMode existingFileActions = container.m_Event.existingFileActions;
                IniFile editOperSettings = container.m_Event.EditOperSettings;
                container.m_Event.existingFileActions = ExistingFileMode.ReplceWithoutSuffixes;
                container.m_Event.EditOperSettings = null;
                IniFile settings;
                try
                {
                    rC = container.m_Event.ConvertFile(new FileSource(tempFilepath, null), folder, FileType.WHTMLToPDF, out settings);
                }
                finally
                {
                    // The restore also runs when ConvertFile throws.
                    container.m_Event.existingFileActions = existingFileActions;
                    container.m_Event.EditOperSettings = editOperSettings;
                }
            }
            catch (Exception ex)
            {
                ((IXLogger)container.m_Utils).Error(ex.ToString());
            }
            return rC;
        }

        /// <summary>
        /// Builds the Summary report: a table of document names with printed pages and their total,
        /// a table of document counts per type with their total and, when m_Rules has items, a
        /// table of failures. Returns false with ident null when m_Manager is null; on an exception
        /// it logs and returns false.
        /// </summary>
        private bool AssetMethod(out string ident)
        {
            ident = null;
            if (m_Manager == null)
            {
                return false;
            }
            try
            {
                ident = ("<!DOCTYPE html><html><head>\r\n" + "<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n" + "<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n" + "<body>") + "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n" + "        <tr>\r\n" + "            <td><strong>" + T._("Document name", "") + "</strong></td>\r\n" + "            <td width=\"200\"><strong>" + T._("Printed pages", "") + "</strong></td>\r\n" + "        </tr>\r\n";
                Dictionary<string, ErrorWrapper> dictionary = new Dictionary<string, ErrorWrapper>();
                int num = 0;
                int num2 = 0;
                foreach (StatisticPrnItem manaage in m_Manager)
                {
                    string flName;
                    // Files under the temp folder are shown by file name only, without the temp
                    // path; other paths are shown in full. Names are HTML-encoded so characters
                    // such as < or & show as text.
                    if (manaage.filepath.StartsWith(container.m_Event.TempFolderPath))
                    {
                        flName = LongPath.GetFileName(manaage.filepath);
                    }
                    else
                    {
                        flName = manaage.filepath;
                    }
                    ident = ident + "<tr>\r\n<td>" + WebUtility.HtmlEncode(flName) + "</td>\r\n" + string.Format("<td>{0}</td>\r\n</tr>\r\n", manaage.printedPages);
                    // Each item is handed with its source info and page count to the main window's
                    // AddMapping, which fills dictionary; its values then form the per-type table.
                    container.AddMapping(manaage.srcf, manaage.srcFilepath, manaage.printedPages, dictionary);
                    // Running page total; items with 3 and 5 pages give a total row of 8.
                    num2 += manaage.printedPages;
                }
                ident = ident + "<tr>\r\n <td><strong>" + T._("Total printed pages", "") + "</strong></td>\r\n" + $" <td><strong>{num2}</strong></td>\r\n" + "</tr>\r\n</tbody>\r\n</table>\r\n" + "<p>&nbsp;</p>\r\n" + "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n" + "        <tr>\r\n" + "        <td><strong>" + T._("Document type", "") + "</strong></td>\r\n" + "            <td width=\"200\"><strong>" + T._("Total documents", "") + "</strong></td>\r\n" + "        </tr>\r\n";
                // Each entry gives its label from ComputeSingleton and its count from
                // _ParamWrapper; num adds the counts for the total documents row.
                foreach (ErrorWrapper value in dictionary.Values)
                {
                    ident = ident + "<tr>\r\n<td>" + value.ComputeSingleton(container.m_Event.fileInfo) + "</td>\r\n" + string.Format("<td>{0}</td>\r\n</tr>\r\n", value._ParamWrapper);
                    num += value._ParamWrapper;
                }
                ident = ident + "<tr>\r\n <td><strong>" + T._("Total printed documents", "") + "</strong></td>\r\n" + $" <td><strong>{num}</strong></td>\r\n" + "</tr>\r\n</tbody>\r\n</table>\r\n";
                if (!m_Rules.IsNullOrEmpty())
                {
                    ident = ident + "<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n            <td><strong>" + T._("Failed to print", "") + "</strong></td>\r\n            <td><strong>" + T._("Error details", "") + "</strong></td>\r\n        </tr>\r\n";
                    foreach (StatisticPrnItem rule in m_Rules)
                    {
                        // Failure rows show the path shortened by ShortenPathUsingMacros and
                        // HTML-encoded, with the rc description in red.
                        ident = ident + "<tr>\r\n<td>" + WebUtility.HtmlEncode(rule.filepath.ShortenPathUsingMacros()) + "</td>\r\n" + "<td><span style=\"color:#ff0000;\">" + rule.rc.GetDescription() + "</span></td>\r\n" + "</tr>\r\n";
                    }
                    ident = ident + "</tbody>\r\n" + "</table>\r\n";
                }
                ident = ident + "</body>\r\n" + "</html>\r\n";
                return true;
            }
            catch (Exception ex)
            {
                container.m_Utils.RunInstance(ex.ToString());
            }
            return false;
        }

        /// <summary>
        /// Builds the SummaryWithoutPages report with the same layout as AssetMethod but with no
        /// page column and no page total; page counts are still passed to AddMapping, so the
        /// per-type table is filled the same way.
        /// </summary>
        private bool PushMethod(out string item)
        {
            item = null;
            if (m_Manager == null)
            {
                return false;
            }
            try
            {
                item = ("<!DOCTYPE html><html><head>\r\n" + "<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n" + "<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n" + "<body>") + "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n" + "        <tr>\r\n" + "            <td><strong>" + T._("Document name", "") + "</strong></td>\r\n" + "        </tr>\r\n";
                Dictionary<string, ErrorWrapper> dictionary = new Dictionary<string, ErrorWrapper>();
                int num = 0;
                foreach (StatisticPrnItem manaage in m_Manager)
                {
                    string flName;
                    if (manaage.filepath.StartsWith(container.m_Event.TempFolderPath))
                    {
                        flName = LongPath.GetFileName(manaage.filepath);
                    }
                    else
                    {
                        flName = manaage.filepath;
                    }
                    item = item + "<tr>\r\n<td>" + WebUtility.HtmlEncode(flName) + "</td>\r\n";
                    container.AddMapping(manaage.srcf, manaage.srcFilepath, manaage.printedPages, dictionary);
                }
                item = item + "</tbody>\r\n</table>\r\n" + "<p>&nbsp;</p>\r\n" + "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n" + "        <tr>\r\n" + "        <td><strong>" + T._("Document type", "") + "</strong></td>\r\n" + "            <td width=\"200\"><strong>" + T._("Total documents", "") + "</strong></td>\r\n" + "        </tr>\r\n";
                foreach (ErrorWrapper value in dictionary.Values)
                {
                    item = item + "<tr>\r\n<td>" + value.ComputeSingleton(container.m_Event.fileInfo) + "</td>\r\n" + string.Format("<td>{0}</td>\r\n</tr>\r\n", value._ParamWrapper);
                    num += value._ParamWrapper;
                }
                item = item + "<tr>\r\n <td><strong>" + T._("Total printed documents", "") + "</strong></td>\r\n" + $" <td><strong>{num}</strong></td>\r\n" + "</tr>\r\n</tbody>\r\n</table>\r\n";
                if (!m_Rules.IsNullOrEmpty())
                {
                    item = item + "<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n            <td><strong>" + T._("Failed to print", "") + "</strong></td>\r\n            <td><strong>" + T._("Error details", "") + "</strong></td>\r\n        </tr>\r\n";
                    foreach (StatisticPrnItem rule in m_Rules)
                    {
                        item = item + "<tr>\r\n<td>" + WebUtility.HtmlEncode(rule.filepath.ShortenPathUsingMacros()) + "</td>\r\n" + "<td><span style=\"color:#ff0000;\">" + rule.rc.GetDescription() + "</span></td>\r\n" + "</tr>\r\n";
                    }
                    item = item + "</tbody>\r\n" + "</table>\r\n";
                }
                item = item + "</body>\r\n" + "</html>\r\n";
                return true;
            }
            catch (Exception ex)
            {
                container.m_Utils.RunInstance(ex.ToString());
            }
            return false;
        }

        /// <summary>
        /// Builds the PerFolder report: file names grouped under their folder in bold, folders in
        /// sorted order, names in the order they appear in m_Manager, with a blank line after each
        /// folder.
        /// </summary>
        private bool DefineMethod(out string instance)
        {
            instance = null;
            if (m_Manager == null)
            {
                return false;
            }
            try
            {
                instance = "<!DOCTYPE html><html><head>\r\n" + "<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n" + "<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n" + "<body>";
                Dictionary<string, List<string>> dictionary = new Dictionary<string, List<string>>();
                foreach (StatisticPrnItem manaage in m_Manager)
                {
                    string directoryName = LongPath.GetDirectoryName(manaage.filepath);
                    // Creates the list the first time a folder is seen; for paths a\x, b\y, a\z
                    // the folder a gets x then z and b gets y. Duplicate names are kept.
                    if (!dictionary.ContainsKey(directoryName))
                    {
                        dictionary[directoryName] = new List<string>();
                    }
                    dictionary[directoryName].Add(LongPath.GetFileName(manaage.filepath));
                }
                // Sorting by folder key with the default string comparer makes the folder order
                // independent of the order in m_Manager.
                foreach (KeyValuePair<string, List<string>> item in (from x in dictionary.ToList()
                                                                     orderby x.Key
                                                                     select x).ToList())
                {
                    instance = instance + "<strong>" + WebUtility.HtmlEncode(item.Key) + "</strong><br>";
                    foreach (string item2 in item.Value)
                    {
                        instance = instance + WebUtility.HtmlEncode(item2) + "<br>";
                    }
                    instance = instance + "<br>";
                }
                instance = (instance + "</body>\r\n" + "</html>\r\n");
                return true;
            }
            catch (Exception ex)
            {
                container.m_Utils.RunInstance(ex.ToString());
            }
            return false;
        }
    }
}
