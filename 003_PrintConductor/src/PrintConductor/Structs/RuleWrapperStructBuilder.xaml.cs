/*
 * Dialog that gathers log files for export: the .xml files in the folder of m_Utils.Path, plus,
 * when ExportSettingsToo is set, the saved settings file and a newly written file list. Entries go
 * into indexer, which is bound to FileList; selecting one shows its bytes in the hex viewer, and
 * the export handler zips every listed path into a timestamped archive under the user's documents
 * folder. The list is filled only after a handler queues a deferred call that runs once the
 * dispatcher is idle.
 */
using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.Linq;
using System.Globalization;
using System.Windows.Controls;
using System.Windows;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using System.IO;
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
    public partial class RuleWrapperStructBuilder : Window
    {
        /// <summary>
        /// The main window, taken in the constructor; supplies the log path, temp folder, settings
        /// object and logger.
        /// </summary>
        private readonly Advisor _Annotation;

        /// <summary>
        /// One entry per file to export and also the data context of FileList, so the list on
        /// screen and the archive hold the same paths.
        /// </summary>
        private readonly List<RequestImporterDef> indexer = new List<RequestImporterDef>();

        /// <summary>
        /// Backing field of ExportSettingsToo; true unless changed before the list is filled.
        /// </summary>
        private bool _Printer = true;

        public bool ExportSettingsToo
        {
            get
            {
                return _Printer;
            }
            set
            {
                _Printer = value;
            }
        }

        public RuleWrapperStructBuilder()
        {
            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.DialogWindow);
            InitializeComponent();
            _Annotation = (Application.Current.MainWindow as Advisor);
        }

        /// <summary>
        /// Handler that reapplies the dialog chrome and queues InsertMethod at ContextIdle
        /// priority, so the file search runs after pending layout and rendering work instead of
        /// inside this handler.
        /// </summary>
        private void ValidateMethod(object sender, RoutedEventArgs e)
        {
            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.DialogWindow);
            base.Dispatcher.BeginInvoke(new Action(InsertMethod), DispatcherPriority.ContextIdle, null);
        }

        /// <summary>
        /// Searches only the top level of the log folder for .xml files; any exception there is
        /// swallowed, keeping whatever entries were already added.
        /// </summary>
        private void QueryMethod()
        {
            try
            {
                string[] files = LongDirectory.GetFiles(LongPath.GetDirectoryName(_Annotation.m_Utils.Path), "*.xml", SearchOption.TopDirectoryOnly);
                foreach (string filepath in files)
                {
                    indexer.Add(new RequestImporterDef
                    {
                        LogFilePath = filepath
                    });
                }
            }
            catch
            {
            }
            if (ExportSettingsToo)
            {
                // Saving first makes the file on disk match the current settings before its path
                // is listed.
                _Annotation.broadcaster.Save();
                indexer.Add(new RequestImporterDef
                {
                    LogFilePath = _Annotation.broadcaster.FilePath
                });
                string text = LongPath.Combine(_Annotation.m_Event.TempFolderPath, "last.flist");
                // The file list is written to last.flist in the temp folder and listed only on
                // S_OK; otherwise the error is logged and the export goes on without it.
                if (_Annotation.VerifyWrapper(text) == RC.S_OK)
                {
                    indexer.Add(new RequestImporterDef
                    {
                        LogFilePath = text
                    });
                }
                else
                {
                    ((IXLogger)_Annotation.m_Utils).Error("Can't create file list: \"" + text + "\"");
                }
            }
            // With nothing found, the user is warned and the window is closed.
            if (indexer.IsNullOrEmpty())
            {
                RichMsgBox.Show(T._("No log files found", ""), T._("Warning", ""), RichMsgBox.ButtonKind.OK, MessageBoxImage.Exclamation, null, RichMsgBox.Flags.None);
                Close();
            }
            FileList.DataContext = indexer;
        }

        /// <summary>
        /// Export handler: creates an export folder under the user's documents folder, names the
        /// zip with the current time and archives every listed path. Archive.Create gets the list
        /// and the output path by ref, and the path it leaves in text2 is the one opened with
        /// Win32.ExploreFile. The window closes whether or not the folder or the archive was
        /// created.
        /// </summary>
        private void ReflectMethod(object sender, RoutedEventArgs e)
        {
            string text = LongPath.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Print Conductor Export");
            string text2 = default(string);
            if (text.CreateFolder_Logged(_Annotation.m_Utils))
            {
                text2 = LongPath.Combine(text, "Export (" + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture) + ").zip");
                string outArchFile = text2;
                List<string> list = indexer.Select((RequestImporterDef x) => x.LogFilePath).ToList();
                if (Archive.Create(outArchFile, ref list, ref text2) == RC.S_OK)
                {
                    Win32.ExploreFile(this.GetWindowHandle(), text2);
                }
                else
                {
                    RichMsgBox.Show(T._("Add log files to archive failed", ""), T._("Alert", ""), RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand, null, RichMsgBox.Flags.None);
                }
            }
            Close();
        }

        private void RestartMethod(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Shows the newly selected file in the hex viewer. When the selection is cleared,
        /// SelectedItem is null, the member access throws and the text box shows the exception
        /// instead; an error from Open is shown the same way.
        /// </summary>
        private void ExcludeMethod(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                LogContent_txt.Visibility = Visibility.Collapsed;
                LogContent_hex.Visibility = Visibility.Visible;
                string filepath = ((sender as ListView).SelectedItem as RequestImporterDef).LogFilePath;
                LogContent_hex.Open(filepath);
            }
            catch (Exception ex)
            {
                LogContent_hex.Visibility = Visibility.Collapsed;
                LogContent_txt.Visibility = Visibility.Visible;
                LogContent_txt.Text = ex.ToString();
            }
        }

        /// <summary>
        /// Runs when the queued dispatcher call fires.
        /// </summary>
        private void InsertMethod()
        {
            QueryMethod();
        }
    }
}
