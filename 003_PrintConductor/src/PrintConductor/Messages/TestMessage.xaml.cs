/*
 * Runs a print estimation through the main window, shows its HTML report in a dialog and lets the
 * user save it as PDF, CSV or XLSX. ShowEstimation must be called to open the window; it fills
 * both report strings through StartThread and closes without showing if that fails. CSV is written
 * directly. PDF and XLSX are made by writing the HTML or CSV report to a temporary folder and
 * handing it to the main window's ConvertFile, with overwrite mode forced for that call. Each save
 * outcome is passed to the main window's config and shown in a message box.
 */
using System;
using System.Windows;
using TaskProcessor.Communicator;
using Microsoft.Win32;
using Utils;
using Utils.Localization;
using System.Windows.Controls;
using PrintConductor.Visitors;

namespace PrintConductor.Messages
{
    /// <summary>
    /// Interaction logic for TestMessage.xaml
    /// </summary>
    public partial class PrintEstimationDialog : Window
    {
        private TaskMessage _MainMessage;
        private WebBrowser WebBrowser;
        private string _reportHtml;
        private string _reportCsv;

        private string GetDefaultFileName()
        {
            // The pattern uses hyphens instead of colons, which Windows file names cannot contain.
            // Invariant culture keeps the digits independent of the user's locale.
            return "Report " + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// No setup happens here; InitializeComponent runs later, in ShowEstimation or in
        /// CloseWithoutShowing.
        /// </summary>
        public PrintEstimationDialog() { }

        public bool ShowEstimation(bool stop)
        {
            _MainMessage = Application.Current.MainWindow as TaskMessage;
            // StartThread fills _reportHtml and _reportCsv and receives the stop flag unchanged. A
            // false result ends the method without the dialog ever being shown.
            if (!_MainMessage.StartThread(out _reportHtml, out _reportCsv, stop))
            {
                CloseWithoutShowing();
                return false;
            }

            // CancelUtils is called only when the version number casts to 12 or more; on lower
            // values the window skips that call.
            if ((int)OSVersionInfo.VersionNumber >= 12)
            {
                (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.WindowFormResizableFlatButton);
            }

            InitializeComponent();

            this.SaveAs_btn.Content = T._("Save as…");

            // A dialog closed without setting DialogResult returns null, which GetValueOrDefault
            // turns into false.
            return this.ShowDialog().GetValueOrDefault();
        }

        private void window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The browser is created in code and placed in row 0 of Right_pnl. Any failure
                // while creating it or navigating is passed to config.Error, and the window stays
                // open without a report.
                WebBrowser = new WebBrowser();
                Grid.SetRow(WebBrowser, 0);
                this.Right_pnl.Children.Add(WebBrowser);
                WebBrowser.NavigateToString(_reportHtml);
            }
            catch (Exception ex)
            {
                _MainMessage.config.Error(string.Format("Exception: {0}", ex));
            }
        }

        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void save_btn_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog
            {
                Title = T._("Save as"),
                Filter = T._("PDF File (*.pdf)|*.pdf|CSV File (*.csv)|*.csv|XLSX File (*.xlsx)|*.xlsx|All Files (*.*)|*.*"),
                FileName = GetDefaultFileName()
            };
            bool? result = dialog.ShowDialog();
            if (result.GetValueOrDefault())
            {
                FileType savedOutputFileType;
                // FilterIndex is 1-based and follows the filter order. Index 2 means CSV and 3
                // means XLSX; 1, 4 (All Files) or any other value falls back to PDF.
                switch (dialog.FilterIndex)
                {
                    case 2:
                        savedOutputFileType = FileType.Csv;
                        break;
                    case 3:
                        savedOutputFileType = FileType.Xlsx;
                        break;
                    case 1:
                    default:
                        savedOutputFileType = FileType.Pdf;
                        break;
                }
                this._MainMessage.config.ExcludeProperty(string.Format("Save estimation report as {0}", savedOutputFileType), false);
                string fileName = LongPath.GetFileNameWithoutExtension(dialog.FileName);
                string dir = LongPath.GetDirectoryName(dialog.FileName);

                RC action;
                switch (savedOutputFileType)
                {
                    case FileType.Csv:
                        try
                        {
                            LongFile.WriteAllText(LongPath.Combine(dir, fileName + ".csv"), _reportCsv, System.Text.Encoding.UTF8);
                            // RC value 0 marks success, which is the value tested after the
                            // switch.
                            action = 0;
                        }
                        catch
                        {
                            // Any exception from writing is reduced to ERROR_CANT_SAVE, so its
                            // details are not reported.
                            action = RC.ERROR_CANT_SAVE;
                        }
                        break;
                    case FileType.Xlsx:
                        action = SaveAsXlsx(fileName, dir);
                        break;
                    case FileType.Pdf:
                        action = SaveAsPdf(fileName, dir);
                        break;
                    default:
                        action = SaveAsPdf(fileName, dir);
                        break;
                }

                if (action == 0)
                {
                    // The path shown is rebuilt from the dialog's directory and base name plus the
                    // upper-cased type name. For example, r\Report.xlsx chosen under filter 3 is
                    // shown as r\Report.XLSX.
                    var filepath = System.IO.Path.GetDirectoryName(dialog.FileName) + "\\" + System.IO.Path.GetFileNameWithoutExtension(dialog.FileName) + "." + savedOutputFileType.ToString().ToUpperInvariant();
                    this._MainMessage.config.ExcludeProperty("Successfully saved to \"" + filepath + "\"", false);
                    Utils.Controls.RichMsgBox.Show("Successfully saved to \"" + filepath + "\"", "Information", Utils.Controls.RichMsgBox.ButtonKind.OK, MessageBoxImage.Information, null, Utils.Controls.RichMsgBox.Flags.NONE);
                }
                else
                {
                    // The error text joins the type name with the RC description, for example
                    // "Save as Pdf error: " followed by that description.
                    this._MainMessage.config.MoveProperty(string.Format("Save as {0} error: {1}", savedOutputFileType, action.GetDescription()));
                    Utils.Controls.RichMsgBox.Show(string.Format("Save as {0} error: {1}", savedOutputFileType, action.GetDescription()), "Alert", Utils.Controls.RichMsgBox.ButtonKind.OK, MessageBoxImage.Error, null, Utils.Controls.RichMsgBox.Flags.NONE);
                }
            }
        }

        private void CloseWithoutShowing()
        {
            // InitializeComponent still runs before Close, even though the window is never shown.
            InitializeComponent();
            this.Close();
        }

        private RC SaveAsXlsx(string fileName, string dir)
        {
            // OPEN_FILE is returned when an exception is raised before ConvertFile assigns a
            // result, for instance when the temporary CSV cannot be written.
            RC result = RC.OPEN_FILE;
            try
            {
                // Each call gets a unique 2xlsx folder under TempFolderPath, so the intermediate
                // CSV can keep the user's chosen base name; the chosen directory dir is passed to
                // ConvertFile.
                string str = FSExtensions.GetUniqueFolder(_MainMessage.m_Object.TempFolderPath, "2xlsx", true) + "\\" + fileName + ".csv";
                LongFile.WriteAllText(str, _reportCsv, System.Text.Encoding.UTF8);
                ExistingFileMode originalExistingFileAction = _MainMessage.m_Object.existingFileActions;
                IniFile originalEditOperSettings = _MainMessage.m_Object.EditOperSettings;
                // Overwrite mode and null EditOperSettings apply only to this conversion. The
                // originals are put back once ConvertFile finishes, even if it throws.
                try
                {
                    _MainMessage.m_Object.existingFileActions = ExistingFileMode.MODE_OVERWRITE;
                    _MainMessage.m_Object.EditOperSettings = null;

                    IniFile iniFile;
                    result = _MainMessage.m_Object.ConvertFile(new FileSource(str), dir, FileType.Xlsx, out iniFile);
                }
                finally
                {
                    _MainMessage.m_Object.existingFileActions = originalExistingFileAction;
                    _MainMessage.m_Object.EditOperSettings = originalEditOperSettings;
                }
            }
            catch (Exception ex)
            {
                // The exception text goes to config.Error. The pending result, which is OPEN_FILE
                // unless ConvertFile already returned, goes back to the caller.
                _MainMessage.config.Error(ex.ToString());
            }
            return result;
        }

        private RC SaveAsPdf(string fileName, string dir)
        {
            RC result = RC.OPEN_FILE;
            try
            {
                // Same steps as SaveAsXlsx, except that the HTML report is written to a unique
                // 2pdf temporary folder and converted to Pdf.
                string str = FSExtensions.GetUniqueFolder(_MainMessage.m_Object.TempFolderPath, "2pdf", true) + "\\" + fileName + ".html";
                LongFile.WriteAllText(str, _reportHtml, System.Text.Encoding.UTF8);

                ExistingFileMode originalExistingFileAction = _MainMessage.m_Object.existingFileActions;
                IniFile originalEditOperSettings = _MainMessage.m_Object.EditOperSettings;
                // As with XLSX, these settings are swapped for the conversion and restored once
                // ConvertFile finishes, even if it throws.
                try
                {
                    _MainMessage.m_Object.existingFileActions = ExistingFileMode.MODE_OVERWRITE;
                    _MainMessage.m_Object.EditOperSettings = null;

                    IniFile outputSettings;
                    result = _MainMessage.m_Object.ConvertFile(new FileSource(str), dir, FileType.Pdf, out outputSettings);
                }
                finally
                {
                    _MainMessage.m_Object.existingFileActions = originalExistingFileAction;
                    _MainMessage.m_Object.EditOperSettings = originalEditOperSettings;
                }
            }
            catch (Exception ex)
            {
                _MainMessage.config.Error(ex.ToString());
            }
            return result;
        }
    }
}
