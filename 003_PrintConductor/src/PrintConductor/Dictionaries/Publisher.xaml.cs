/*
 * Builds an HTML print report and either shows it in a dialog or saves it as PDF. The builders
 * read mock (printed items) and _Queue (failed items), which this class never fills itself. Both
 * DestroyWatcher (show) and ComputeWatcher (save to a folder) go through ReadWatcher, which picks
 * one of three HTML builders by the main window's report kind and keeps the text in m_Html. The
 * dialog loads m_Html into a WebBrowser. Its save handler, like ComputeWatcher, passes m_Html to
 * FlushWatcher, which writes a temporary HTML file and has the main window's converter turn it
 * into a PDF. mainWindow is taken from Application.Current and used for logging, the temp folder
 * and conversion.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Common;
using PrintConductor.Consumers.HelperComparator;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;

namespace PrintConductor.Dictionaries
{
    /// <summary>
    /// Interaction logic for Publisher.xaml
    /// </summary>
    public partial class Publisher : Window
    {
        /// <summary>
        /// Items that printed. Every builder returns false while this is null; each item's
        /// filepath, srcf, srcFilepath and printedPages feed the tables.
        /// </summary>
        internal List<StatisticPrnItem> mock = null;
        /// <summary>
        /// Items that failed to print. When null or empty, the failed table is left out of both
        /// summaries, and the per-folder report ignores this list.
        /// </summary>
        internal List<StatisticPrnItem> _Queue = null;

        /// <summary>
        /// The XAML is not loaded here; DestroyWatcher or IncludeWatcher calls InitializeComponent
        /// later.
        /// </summary>
        public Publisher()
        {
        }

        /// <summary>
        /// Shows the report as a modal dialog. The HTML is built first, so a failed build closes
        /// the never-shown window through IncludeWatcher and returns. The chrome style is applied
        /// only when OSVersionInfo.VersionNumber is 12 or more. InitializeComponent runs before the
        /// title and buttons are set because those controls come from the XAML.
        /// </summary>
        public void DestroyWatcher()
        {
            if (!ReadWatcher())
            {
                IncludeWatcher();
                return;
            }

            // The cast gives null if the main window is not a TaskMessage, and later calls through
            // mainWindow would then throw.
            mainWindow = Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;

            if ((int)OSVersionInfo.VersionNumber >= 12)
                (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.BasicExtra);

            InitializeComponent();
            Title = T._("Detailed report");
            // Only one button stays visible, relabelled to close the window, since the dialog just
            // displays the report.
            Cancel_btn.Visibility = Visibility.Collapsed;
            Ok_btn.Content = T._("Close");
            ShowDialog();
        }

        /// <summary>
        /// The browser is created on Loaded, after m_Html was filled by ReadWatcher, and any
        /// failure is logged instead of crashing the dialog.
        /// </summary>
        void StartWatcher(object sender, RoutedEventArgs e)
        {
            try
            {
                // A new browser is created on each call and placed in row 0 of Right_pnl. The HTML
                // string is loaded directly, with no file on disk.
                WebBrowser = new WebBrowser();
                Grid.SetRow(WebBrowser, 0);

                Right_pnl.Children.Add(WebBrowser);

                WebBrowser.NavigateToString(m_Html);
            }
            catch(Exception error)
            {
                mainWindow.config.Error($"Exception: {error}");
            }
        }

        /// <summary>
        /// HTML from the last ReadWatcher call. It is null if the chosen builder stopped on a null
        /// mock, and partial if a builder threw. A report kind not handled in the switch leaves the
        /// previous value. StartWatcher and FlushWatcher read it.
        /// </summary>
        string m_Html;
        /// <summary>
        /// StartWatcher, CountWatcher and FlushWatcher use this without looking it up, so one of
        /// the entry points must have set it first.
        /// </summary>
        PrintConductor.Messages.TaskMessage mainWindow;
        WebBrowser WebBrowser;

        /// <summary>
        /// Picks the builder for the report kind chosen in the facade; a kind not listed leaves
        /// built false, and the call logs a failure.
        /// </summary>
        public bool ReadWatcher()
        {
            // Refreshed here so the builders, and FlushWatcher afterwards, use the current main
            // window.
            mainWindow = Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;

            bool built = false;

            // Each builder gets m_Html as its out argument, so for a listed kind the field holds
            // the new HTML, or null, after the call.
            switch (mainWindow.m_Facade.algoModel)
            {
                case PsFieldStatusEnum.Summary:
                    built = RevertWatcher(out m_Html);
                    break;

                case PsFieldStatusEnum.SummaryWithoutPages:
                    built = ValidateBase(out m_Html);
                    break;

                case PsFieldStatusEnum.PerFolder:
                    built = TestBase(out m_Html);
                    break;
            }

            if (!built)
            {
                mainWindow.config.MoveProperty($"Calculate report \"{mainWindow.m_Facade.algoModel}\" failed");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds the report and saves it as PDF into folder without showing the window. An empty
        /// folder returns before the try, so IncludeWatcher does not run in that case. In every
        /// other case, including a failed build, the finally block closes the window. Success is
        /// logged with the folder; any other rc from FlushWatcher is logged, shown with its
        /// description and returned.
        /// </summary>
        internal RC ComputeWatcher(string folder)
        {
            mainWindow = Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;

            if (folder.IsNullOrEmpty())
            {
                string msg = "Please, set the folder for detailed report";
                mainWindow.config.MoveProperty(msg);
                RichMsgBox.Show(msg, "Alert");
                return RC.CalcReportFolderIsEmpty;
            }

            RC rc = RC.Fail;

            try
            {
                if (!ReadWatcher()) return RC.PrepareReportFail;
                // The file name comes from the current time, so a new name is made for each save.
                rc = FlushWatcher(ConcatBase(), folder);

                if (rc == RC.Ok)
                {
                    mainWindow.config.ExcludeProperty("Detailed report successfully saved to \"" + folder + "\"");
                    return rc;
                }

                string msg1 = "Save detailed report as PDF failed: " + rc.GetDescription();
                mainWindow.config.MoveProperty(msg1);
                RichMsgBox.Show(msg1, "Alert");
            }
            finally
            {
                IncludeWatcher();
            }

            return rc;
        }

        /// <summary>
        /// Loads the XAML and closes the window; it is used on the paths where the window was never
        /// shown.
        /// </summary>
        void IncludeWatcher()
        {
            InitializeComponent();
            Close();
        }

        /// <summary>
        /// Handler that ends the modal dialog with DialogResult true.
        /// </summary>
        void RemoveWatcher(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }
        /// <summary>
        /// Timestamp name: "Report " followed by the date and time, with hyphens between the parts.
        /// The invariant culture keeps the digits and separators fixed, and there are no colons,
        /// which Windows file names cannot contain.
        /// </summary>
        string ConcatBase() => "Report " + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture);

        /// <summary>
        /// Save handler. The folder and the name without its extension come from the chosen path,
        /// and FlushWatcher converts there. The success message always ends in ".pdf": choosing
        /// D:\Out\a.txt writes a.html to the temp folder and reports D:\Out\a.pdf. Cancelling the
        /// dialog does nothing, since GetValueOrDefault turns a null result into false.
        /// </summary>
        void CountWatcher(object sender, RoutedEventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog()
            {
                Title = T._("Save as PDF"),
                Filter = T._("PDF File (*.pdf)|*.pdf|All Files (*.*)|*.*"),
                FileName = ConcatBase()
            };

            if (dialog.ShowDialog().GetValueOrDefault())
            {
                mainWindow.config.ExcludeProperty("Save report as PDF");
                RC rc = FlushWatcher(Path.GetFileNameWithoutExtension(dialog.FileName), Path.GetDirectoryName(dialog.FileName));

                if (rc == RC.Ok)
                {
                    string msg1 = Path.GetDirectoryName(dialog.FileName) + "\\" + Path.GetFileNameWithoutExtension(dialog.FileName) + ".pdf";
                    mainWindow.config.ExcludeProperty("Successfully saved to \"" + msg1 + "\"");
                    RichMsgBox.Show("Successfully saved to \"" + msg1 + "\"", "Information", icon: MessageBoxImage.Information);
                    return;
                }

                mainWindow.config.MoveProperty("Save as PDF error: " + rc.GetDescription());
                RichMsgBox.Show("Save as PDF error: " + rc.GetDescription(), "Alert");
            }
        }

        /// <summary>
        /// Writes m_Html as a UTF-8 HTML file in a unique temp subfolder and converts it to PDF
        /// in folder; returns RC.Fail if an exception is thrown.
        /// </summary>
        RC FlushWatcher(string name, string folder)
        {
            RC rc = RC.Fail;

            try
            {
                // The HTML file is named after name, so the file handed to the converter carries
                // the report name.
                string htmlPath = mainWindow.m_Object.TempFolderPath.GetUniqueFolder("2pdf", true) + "\\" + name + ".html";
                LongFile.WriteAllText(htmlPath, m_Html, Encoding.UTF8);

                // The converter reads its overwrite mode and edit settings from shared state on
                // m_Object. The current values are therefore saved, set to Overwrite and null for
                // this one conversion, and put back afterwards.
                ExistingFileMode savedMode = mainWindow.m_Object.existingFileActions;
                IniFile savedEditSettings = mainWindow.m_Object.EditOperSettings;
                mainWindow.m_Object.existingFileActions = ExistingFileMode.Overwrite;
                mainWindow.m_Object.EditOperSettings = null;
                try
                {
                    rc = mainWindow.m_Object.ConvertFile(new FileSource(htmlPath, null), folder, FileType.Pdf, out _, null);
                }
                finally
                {
                    // This restore also runs when ConvertFile throws, so the overwrite mode and null
                    // settings never stay in place.
                    mainWindow.m_Object.existingFileActions = savedMode;
                    mainWindow.m_Object.EditOperSettings = savedEditSettings;
                }
            }
            catch (Exception e)
            {
                // Exceptions, including a failed temp write before conversion, are logged, and rc
                // stays Fail.
                mainWindow.config.Error(e.ToString());
            }

            return rc;
        }
        #region Format to html

        /// <summary>
        /// Summary builder that appends rows by string concatenation. The first table lists every
        /// printed item with its printedPages and a total; items of 3 and 5 pages give 8. The
        /// second counts documents per type: ReadThread sorts each item into documentTypes, and the
        /// total adds up each type's itemContainer. The third, only when _Queue has items, lists
        /// failed paths with their rc description in red. On an exception it logs, returns false
        /// and leaves html partly built.
        /// </summary>
        bool RevertWatcher(out string html)
        {
            html = null;

            if (mock == null)
                return false;

            try
            {
                // The same page style and table layout repeat in all three builders; the header's
                // second column is fixed at 200 pixels.
                html = "<!DOCTYPE html><html><head>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n"
                             + "<body><table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n            <td><strong>" + T._("Document name") + "</strong></td>\r\n            <td width=\"200\"><strong>" + T._("Printed pages") + "</strong></td>\r\n        </tr>\r\n";

                Dictionary<string, InitializerContainer> documentTypes = new Dictionary<string, InitializerContainer>();
                int totalDocuments = 0;
                int totalPages = 0;

                foreach (StatisticPrnItem item in mock)
                {
                    string name;

                    // Paths inside the temp folder show only the file name; any other path is
                    // shown in full.
                    if (item.filepath.StartsWith(mainWindow.m_Object.TempFolderPath))
                    {
                        name = LongPath.GetFileName(item.filepath);
                    }
                    else
                        name = item.filepath;

                    // Names are HTML-encoded so characters such as < or & in a path keep the
                    // markup intact.
                    html +=
                        "<tr>\r\n"
                        + "<td>" + System.Net.WebUtility.HtmlEncode(name) + "</td>\r\n"
                        + $"<td>{item.printedPages}</td>\r\n</tr>\r\n";

                    mainWindow.ReadThread(item.srcf, item.srcFilepath, item.printedPages, documentTypes);
                    totalPages += item.printedPages;
                }

                html +=
                        "<tr>\r\n <td><strong>" + T._("Total printed pages") + "</strong></td>\r\n"
                        + $" <td><strong>{totalPages}</strong></td>\r\n</tr>\r\n</tbody>\r\n</table>\r\n";

                html += "<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n"
                             + "        <tr>\r\n        <td><strong>" + T._("Document type") + "</strong></td>\r\n            <td width=\"200\"><strong>" + T._("Total documents") + "</strong></td>\r\n        </tr>\r\n";

                // documentTypes is filled only by ReadThread; this loop just reads its values for
                // labels and counts.
                foreach (InitializerContainer w in documentTypes.Values)
                {
                    html +=
                        "<tr>\r\n"
                        + "<td>" + w.CloneException(mainWindow.m_Object.fileInfo) + $"</td>\r\n<td>{w.itemContainer}</td>\r\n</tr>\r\n";
                    totalDocuments += w.itemContainer;
                }

                html +=
                          "<tr>\r\n <td><strong>" + T._("Total printed documents") + $"</strong></td>\r\n <td><strong>{totalDocuments}</strong></td>\r\n</tr>\r\n</tbody>\r\n</table>\r\n";

                if (_Queue.IsNullOrEmpty() == false)
                {
                    html +=
                        "<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n"
                        + "            <td><strong>" + T._("Failed to print") + "</strong></td>\r\n            <td><strong>" + T._("Error details") + "</strong></td>\r\n        </tr>\r\n";

                    foreach (StatisticPrnItem failedItem in _Queue)
                    {
                        // Failed paths are shortened with ShortenPathUsingMacros before encoding,
                        // unlike the printed list, which uses the temp-folder rule.
                        html +=
                            "<tr>\r\n<td>" + System.Net.WebUtility.HtmlEncode(failedItem.filepath.ShortenPathUsingMacros()) + "</td>\r\n"
                           + "<td><span style=\"color:#ff0000;\">" + failedItem.rc.GetDescription() + "</span></td>\r\n</tr>\r\n";
                    }

                    html += "</tbody>\r\n</table>\r\n";
                }

                html += "</body>\r\n</html>\r\n";
                return true;
            }
            catch (Exception e)
            {
                mainWindow.config.MoveProperty(e.ToString());
            }

            return false;
        }

        /// <summary>
        /// Same as the summary but without the pages column and page total. The first table lists
        /// names only, while ReadThread still receives each item's printedPages for the type table.
        /// </summary>
        bool ValidateBase(out string v)
        {
            v = null;

            if (mock == null)
                return false;

            try
            {
                v = "<!DOCTYPE html><html><head>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n"
                             + "<body><table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n            <td><strong>" + T._("Document name") + "</strong></td>\r\n        </tr>\r\n";

                Dictionary<string, InitializerContainer> documentTypes = new Dictionary<string, InitializerContainer>();
                int totalDocuments = 0;

                foreach (StatisticPrnItem item in mock)
                {
                    string name;

                    if (item.filepath.StartsWith(mainWindow.m_Object.TempFolderPath))
                    {
                        name = LongPath.GetFileName(item.filepath);
                    }
                    else
                        name = item.filepath;

                    v +=
                        "<tr>\r\n"
                        + "<td>" + System.Net.WebUtility.HtmlEncode(name) + "</td>\r\n";

                    mainWindow.ReadThread(item.srcf, item.srcFilepath, item.printedPages, documentTypes);
                }

                v += "</tbody>\r\n</table>\r\n<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n"
                             + "        <tr>\r\n        <td><strong>" + T._("Document type") + "</strong></td>\r\n            <td width=\"200\"><strong>" + T._("Total documents") + "</strong></td>\r\n        </tr>\r\n";

                foreach (InitializerContainer w in documentTypes.Values)
                {
                    v +=
                        "<tr>\r\n"
                        + "<td>" + w.CloneException(mainWindow.m_Object.fileInfo) + $"</td>\r\n<td>{w.itemContainer}</td>\r\n</tr>\r\n";
                    totalDocuments += w.itemContainer;
                }

                v +=
                          "<tr>\r\n <td><strong>" + T._("Total printed documents") + $"</strong></td>\r\n <td><strong>{totalDocuments}</strong></td>\r\n</tr>\r\n</tbody>\r\n</table>\r\n";

                if (_Queue.IsNullOrEmpty() == false)
                {
                    v +=
                        "<p>&nbsp;</p>\r\n<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\r\n    <tbody>\r\n        <tr>\r\n"
                        + "            <td><strong>" + T._("Failed to print") + "</strong></td>\r\n            <td><strong>" + T._("Error details") + "</strong></td>\r\n        </tr>\r\n";

                    foreach (StatisticPrnItem failedItem in _Queue)
                    {
                        v +=
                            "<tr>\r\n<td>" + System.Net.WebUtility.HtmlEncode(failedItem.filepath.ShortenPathUsingMacros()) + "</td>\r\n"
                            + "<td><span style=\"color:#ff0000;\">" + failedItem.rc.GetDescription() + "</span></td>\r\n</tr>\r\n";
                    }

                    v += "</tbody>\r\n</table>\r\n";
                }

                v += "</body>\r\n</html>\r\n";
                return true;
            }
            catch (Exception e)
            {
                mainWindow.config.MoveProperty(e.ToString());
            }

            return false;
        }

        /// <summary>
        /// Per-folder builder. Each folder path is written in bold, followed by its file names one
        /// per line, with a blank line between folders. Folders are sorted by path with the default
        /// string ordering; files keep mock order, and repeated names are listed again. For
        /// example, A\x.pdf, B\y.pdf and A\z.pdf give A with x.pdf and z.pdf, then B with y.pdf.
        /// _Queue is not used.
        /// </summary>
        bool TestBase(out string v)
        {
            v = null;

            if (mock == null)
                return false;

            try
            {
                v = "<!DOCTYPE html><html><head>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\r\n<style>body, p, td { font-family: \"Segoe UI\"; font-size: 90%; }</style></head>\r\n"
                             + "<body>";

                // The default dictionary comparer is case-sensitive, so folder paths that differ
                // only in letter case form separate groups.
                Dictionary<string, List<string>> folders = new Dictionary<string, List<string>>();

                foreach (StatisticPrnItem t in mock)
                {
                    string folder = LongPath.GetDirectoryName(t.filepath);

                    if (!folders.ContainsKey(folder))
                    {
                        folders[folder] = new List<string>();
                    }

                    folders[folder].Add(LongPath.GetFileName(t.filepath));
                }

                foreach (var folderEntry in folders.ToList().OrderBy(x=> x.Key).ToList())
                {
                    v += "<strong>" + System.Net.WebUtility.HtmlEncode(folderEntry.Key) + "</strong><br>";
                    foreach (string filename in folderEntry.Value)
                    {
                        v += System.Net.WebUtility.HtmlEncode(filename) + "<br>";
                    }
                    v += "<br>";
                }

                v += "</body>\r\n</html>\r\n";
                return true;
            }
            catch (Exception e)
            {
                mainWindow.config.MoveProperty(e.ToString());
            }

            return false;
        }
        #endregion
    }
}
