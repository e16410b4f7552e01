/*
 * Report viewer for an estimation report: OrderInterpreter fetches the report as HTML and CSV from
 * the main window, shows the HTML in a WebBrowser and lets the user save it as PDF, CSV or XLSX.
 * The window must be opened through OrderInterpreter, which fills the report strings and calls
 * InitializeComponent before showing. CSV is written straight to disk; PDF and XLSX are produced
 * by writing the HTML or CSV to a temp folder and converting it with the main window's converter,
 * whose shared settings are overridden only for that call.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using TaskProcessor.Communicator;
using PrintConductor.Structs;
using PrintConductor.Schemes;

namespace PrintConductor.Records
{
    public partial class StatusStatusRecord
    {
        private PrintConductor.Structs.Advisor _mainWindow;
        private WebBrowser WebBrowser;
        private string _reportHtml;
        private string _reportCsv;

        /// <summary>
        /// Gives "Report " plus yyyy-MM-dd HH-mm-ss in invariant culture; the time uses hyphens
        /// because colons are not allowed in Windows file names.
        /// </summary>
        private string GetDefaultFileName()
        {
            return "Report " + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture);
        }

        public bool OrderInterpreter(bool includesetup)
        {
            _mainWindow = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
            // A false result means there is no report; the window is then initialized and closed
            // without being shown, and the caller gets false.
            if (!_mainWindow.RemoveMapping(out _reportHtml, out _reportCsv, includesetup))
            {
                CloseWithoutShowing();
                return false;
            }

            // ManageValue with Dialog_ext runs only when the OS version number is 12 or higher,
            // and always before InitializeComponent.
            if ((int) OSVersionInfo.VersionNumber >= 12)
                ((IssuerStatusSchema) Application.Current).ManageValue(this, WindowChrome_Style.WindowKind.Dialog_ext);

            InitializeComponent();

            SaveAs_btn.Content = T._("Save as…");

            // True only when the user leaves with OK, which sets DialogResult.
            return ShowDialog() == true;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The browser is built in code and placed in row 0 of Right_pnl; failures are
                // logged and the window stays open without the report.
                WebBrowser = new WebBrowser();
                Grid.SetRow(WebBrowser, 0);
                Right_pnl.Children.Add(WebBrowser);
                WebBrowser.NavigateToString(_reportHtml);
            }
            catch (Exception ex)
            {
                ((IXLogger) _mainWindow.m_Utils).Error(string.Format("Exception: {0}", ex));
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;

            Close();
        }

        private void CloseWithoutShowing()
        {
            InitializeComponent();

            Close();
        }

        private RC SaveAsXlsx(string fileName, string folder)
        {
            // Starts as an error so that any exception below yields a failure code rather than OK.
            RC rc = RC.TaskProcessingUnspecifiedError;

            try
            {
                // The CSV is written under the user's chosen name inside a fresh unique temp
                // subfolder, then converted into the chosen folder.
                string sourcepath = ((Communicator) _mainWindow.m_Event).TempFolderPath.GetUniqueFolder("2xlsx", true) + "\\" + fileName + ".csv";
                LongFile.WriteAllText(sourcepath, _reportCsv, Encoding.UTF8);

                // The converter's shared existing-file mode and edit settings are saved. They are
                // then forced to overwrite with no edits for this one conversion and put back
                // afterwards, even if ConvertFile throws.
                ExistingFileMode mode = ((TaskInvoker) _mainWindow.m_Event).existingFileActions;
                IniFile settings = ((TaskInvoker) _mainWindow.m_Event).EditOperSettings;

                ((TaskInvoker) _mainWindow.m_Event).existingFileActions = ExistingFileMode.Overwrite;
                ((TaskInvoker) _mainWindow.m_Event).EditOperSettings = null;

                try
                {
                    rc = ((TaskInvoker) _mainWindow.m_Event).ConvertFile(new FileSource(sourcepath), folder, FileType.XLSX, out _);
                }
                finally
                {
                    ((TaskInvoker) _mainWindow.m_Event).existingFileActions = mode;
                    ((TaskInvoker) _mainWindow.m_Event).EditOperSettings = settings;
                }
            }
            catch (Exception ex)
            {
                ((IXLogger) _mainWindow.m_Utils).Error(ex.ToString());
            }

            return rc;
        }

        private RC SaveAsPdf(string fileName, string folder)
        {
            // Same flow as SaveAsXlsx, with the HTML report as source and PDF as target; the
            // converter's settings are saved, overridden and restored the same way.
            RC rc = RC.TaskProcessingUnspecifiedError;

            try
            {
                string sourcepath = ((Communicator) _mainWindow.m_Event).TempFolderPath.GetUniqueFolder("2pdf", true) + "\\" + fileName + ".html";
                LongFile.WriteAllText(sourcepath, _reportHtml, Encoding.UTF8);

                ExistingFileMode mode = ((TaskInvoker) _mainWindow.m_Event).existingFileActions;
                IniFile settings = ((TaskInvoker) _mainWindow.m_Event).EditOperSettings;

                ((TaskInvoker) _mainWindow.m_Event).existingFileActions = ExistingFileMode.Overwrite;
                ((TaskInvoker) _mainWindow.m_Event).EditOperSettings = null;

                try
                {
                    rc = ((TaskInvoker) _mainWindow.m_Event).ConvertFile(new FileSource(sourcepath), folder, FileType.PDF, out _);
                }
                finally
                {
                    ((TaskInvoker) _mainWindow.m_Event).existingFileActions = mode;
                    ((TaskInvoker) _mainWindow.m_Event).EditOperSettings = settings;
                }
            }
            catch (Exception ex)
            {
                ((IXLogger) _mainWindow.m_Utils).Error(ex.ToString());
            }

            return rc;
        }

        private void SaveAs_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new Microsoft.Win32.SaveFileDialog {
                Title = T._("Save as"),
                Filter = T._("PDF File (*.pdf)|*.pdf|CSV File (*.csv)|*.csv|XLSX File (*.xlsx)|*.xlsx|All Files (*.*)|*.*"),
                FileName = GetDefaultFileName()
            };

            if (dialog.ShowDialog() == true)
            {
                FileType fileType;

                // FilterIndex is 1-based: 1 is PDF, 2 CSV, 3 XLSX; both PDF and All Files (4) fall
                // to the default and save as PDF.
                switch (dialog.FilterIndex)
                {
                    case 2:
                        fileType = FileType.CSV;
                        break;

                    case 3:
                        fileType = FileType.XLSX;
                        break;

                    default:
                        fileType = FileType.PDF;
                        break;
                }

                _mainWindow.m_Utils.AwakeInstance(string.Format("Save estimation report as {0}", fileType), false);

                // The extension the user typed is dropped; the chosen format alone decides the
                // output extension.
                string file = LongPath.GetFileNameWithoutExtension(dialog.FileName);
                string folder = LongPath.GetDirectoryName(dialog.FileName);

                RC rc;

                switch (fileType)
                {
                    case FileType.CSV:
                        try
                        {
                            LongFile.WriteAllText(LongPath.Combine(folder, file + ".csv"), _reportCsv, Encoding.UTF8);
                            rc = RC.OK;
                        }
                        catch
                        {
                            // Any write exception is reported as an output write error instead of
                            // propagating.
                            rc = RC.PCOutputWriteError;
                        }
                        break;

                    case FileType.XLSX:
                        rc = SaveAsXlsx(file, folder);
                        break;

                    default:
                        rc = SaveAsPdf(file, folder);
                        break;
                }

                if (rc == RC.OK)
                {
                    // The shown path is rebuilt from the dialog name with the format as an
                    // upper-case extension. Example: C:\out\r.txt saved with All Files is reported
                    // as C:\out\r.PDF.
                    string result = System.IO.Path.GetDirectoryName(dialog.FileName) + "\\" + System.IO.Path.GetFileNameWithoutExtension(dialog.FileName) + "." + fileType.ToString().ToUpperInvariant();

                    _mainWindow.m_Utils.AwakeInstance("Successfully saved to \"" + result + "\"", false);

                    RichMsgBox.Show("Successfully saved to \"" + result + "\"", "Information",
                        RichMsgBox.ButtonKind.Ok, System.Windows.MessageBoxImage.Information);
                }
                else
                {
                    // Failures are passed to RunInstance rather than AwakeInstance, and the
                    // message box uses the error icon.
                    _mainWindow.m_Utils.RunInstance(string.Format("Save as {0} error: {1}", fileType, rc.GetDescription()));

                    RichMsgBox.Show(string.Format("Save as {0} error: {1}", fileType, rc.GetDescription()), "Alert",
                        RichMsgBox.ButtonKind.Ok, System.Windows.MessageBoxImage.Error);
                }
            }
        }
    }
}
