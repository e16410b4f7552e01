/*
 * Implements the print-task window's pre-print checks, its printer-queue wait, the moving, copying
 * or deleting of files after printing, and the quick-settings grid of text, image and barcode
 * watermarks. The check methods return flags built from the task settings, the file list's sort
 * state and the macros found across all edit operations. LogoutComparator is the shared macro scan
 * that SelectComparator, ReflectComparator, MapComparator and GetComparator filter. The watermark
 * grid QSEditOper_pg is loaded from the IniFile `mapping` by ResolveComparator. Each edit to the
 * grid goes through AwakeComparator, which refreshes the open watermark forms and writes the rows
 * back to `mapping`.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Dictionaries;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using T = Utils.Localization.T;
using IniFile = Utils.IniFile;
using static Utils.Controls.RichMsgBox;
using static Utils.Func;
using static Utils.PrinterUtils;
using static TaskProcessor.Communicator.EditOperationsHelper;

namespace PrintConductor.Messages
{
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
        #region Merge Preview

        /// <summary>
        /// Puts the preview pane into its text state: the image grid is hidden and its Source
        /// cleared so the last picture is not left shown, and PreviewText is displayed.
        /// </summary>
        void SearchComparator()
        {
            PreviewImage_grd.Visibility = Visibility.Hidden;
            Preview_img.Source = null;
            PreviewText_txt.Text = PreviewText;
        }

        #endregion

        #region Print Processing

        /// <summary>
        /// Returns false when the queue count or the wait fails, after logging the error text. It
        /// returns true at once for an empty queue, and otherwise returns the wait result.
        /// </summary>
        bool WaitUntilPrinterQueueIsEmpty(string printer, Func<bool> IsProcessing)
        {
            var ec = GetPrinterQueueCount(printer, out var errMessage);

            if (!ec.HasValue)
            {
                config.Info("GetPrinterQueueCount() failed: \"" + errMessage + "\"");
                return false;
            }

            if (ec == 0)
                return true; // Already empty

            // m_Request drives the SBInfo_Status binding, so it is swapped for the waiting value
            // and restored afterwards, with a change notification each time so the status bar
            // re-reads it.
            var requestBackup = m_Request;

            m_Request = -4;
            OnPropertyChanged(nameof(SBInfo_Status));

            // DoEvents is handed in as the polling callback so the window keeps processing
            // messages during the wait; IsProcessing is passed through unchanged.
            var res = PrinterUtils.WaitUntilPrinterQueueIsEmpty(printer, IsProcessing, () => DoEvents(), out errMessage);

            m_Request = requestBackup;
            OnPropertyChanged(nameof(SBInfo_Status));

            if (!res.HasValue)
            {
                config.Info("WaitUntilPrinterQueueIsEmpty() failed: \"" + errMessage + "\"");
                return false;
            }

            // res is known to have a value here, so the cast cannot fail.
            return (bool)res;
        }

        #endregion

        #region Watermark

        /// <summary>
        /// True only when page collage is on, the next document does not start on a new sheet, and
        /// the collage text watermark is enabled; all three must hold.
        /// </summary>
        bool LogoutWatcher()
        {
            return m_Facade._InstanceComparator.ps.pagesCollage.enabled == true &&
                   m_Facade._InstanceComparator.ps.pagesCollage.startNextDocOnNewSheet == false &&
                   m_Facade._InstanceComparator.ps.pagesCollage.printTextWatermark.enabled == true;
        }

        #endregion

        #region Login

        /// <summary>
        /// Returns true with no dialog when ForgotWatcher() gives anything other than
        /// NoReplaceDuplicates. Otherwise a model value of 300 or more resets m_Struct and shows
        /// GetterContainer, and lower values show PublisherContainerDic. Either way the result is
        /// whether that dialog returned true, so a null or false dialog result yields false.
        /// </summary>
        bool DefineComparator()
        {
            if (ForgotWatcher() != StructModelVisitor.NoReplaceDuplicates)
                return true;

            if (m_Facade.m_ComparatorModel >= 300)
            {
                m_Struct = 0;

                var loginWindow = new GetterContainer(m_Facade.m_ComparatorModel) {Owner = this};
                return loginWindow.ShowDialog() == true;
            }
            else
            {
                var licenseWindow = new PublisherContainerDic() {Owner = this};
                return licenseWindow.ShowDialog() == true;
            }
        }

        #endregion

        #region Merge & Print

        /// <summary>
        /// Returns false unless folder cover pages are on and IsListSorted with a null column
        /// reports true. It also returns false when the list is sorted by "Path".
        /// </summary>
        bool CloneComparator()
        {
            var res = m_Object.PrintFolderCoverPage && GridViewHelper.IsListSorted((GridView)FileList_view.View, null);
            if (!res)
                return false;

            var res2 = GridViewHelper.IsListSorted((GridView)FileList_view.View, "Path");
            if (res2)
                return false;

            // A dialog that is not confirmed gives true. Abort gives false, and NoSorting also
            // turns cover pages off before returning false; any other choice gives true.
            var wnd = new ComparatorContainer() {Owner = this};
            if (wnd.ShowDialog() != true)
                return true;

            switch (wnd.OrderBase())
            {
                case ComparatorContainer.InterpreterBase.Abort:
                    return false;

                case ComparatorContainer.InterpreterBase.NoSorting:
                    m_Object.PrintFolderCoverPage = false;
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true after warning the user when printer load balancing is enabled but its
        /// printer list m_Tokenizer is empty; in every other case it returns false without any UI.
        /// </summary>
        bool FindComparator()
        {
            if (m_Facade._StatusComparator.enabled && m_Tokenizer.IsEmpty())
            {
                RichMsgBox.Show(string.Format(T._("The printer list for \"Printer load balancing\" feature cannot be empty.\nPlease add printers to the list."), "Print Conductor"),
                    T._("Warning"),
                    ButtonKind.Ok, MessageBoxImage.Warning
                );
                return true;
            }

            return false;
        }

        /// <summary>
        /// True when any collected macro text contains {SetNo} or {SetNumber}, ignoring case. For
        /// example, a watermark text "Set {setno}" matches. The result is false when no macros
        /// exist at all.
        /// </summary>
        bool SelectComparator()
        {
            if (!LogoutComparator(out var macros))
                return false;

            if (!new[] {"{SetNo}", "{SetNumber}"}.Any(m => macros.Any(v => v.Contains(m, StringComparison.InvariantCultureIgnoreCase))))
                return false;

            return true;
        }

        /// <summary>
        /// Reports which of {ConsecutivePageNo} and {TotalPages} occur in any edit-operation macro.
        /// With macros {"Page {TotalPages}"} the set becomes {"{ConsecutivePageNo}"}? no: it
        /// becomes {"{TotalPages}"} and the method returns true. last stays null only when no
        /// macros exist.
        /// </summary>
        bool ReflectComparator(out HashSet<string> last)
        {
            last = null;

            if (!LogoutComparator(out var macros))
                return false;

            var arr = new[] {"{ConsecutivePageNo}", "{TotalPages}"};
            last = new HashSet<string>();
            foreach (var m in arr)
            foreach (var v in macros)
                if (v.Contains(m, StringComparison.InvariantCultureIgnoreCase))
                    last.Add(m);

            return !last.IsNullOrEmpty();
        }

        /// <summary>
        /// Same scan as ReflectComparator but for {Copy} and {TotalPages}. The set holds the
        /// canonical macro spelling, not the text it was found in, so each macro is listed at most
        /// once.
        /// </summary>
        bool MapComparator(out HashSet<string> task)
        {
            task = null;

            if (!LogoutComparator(out var macros))
                return false;

            var arr = new[] {"{Copy}", "{TotalPages}"};
            task = new HashSet<string>();
            foreach (var m in arr)
            foreach (var v in macros)
                if (v.Contains(m, StringComparison.InvariantCultureIgnoreCase))
                    task.Add(m);

            return !task.IsNullOrEmpty();
        }

        /// <summary>
        /// Walks every edit operation in m_Object.EditOperSettings and unions each operation's
        /// GetMacros() with, for text operations, the macros found in the watermark text. The
        /// HashSet removes duplicates across operations. i is set to the set even when it is empty,
        /// and the return value says whether anything was found.
        /// </summary>
        bool LogoutComparator(out HashSet<string> i)
        {
            i = null;
            var hashset = new HashSet<string>();
            var action = new Action<ProcId, string, int, Tp_Base>((proc, section, index, proc2) =>
            {
                var f = proc2.GetMacros();
                foreach (var x in f)
                    hashset.Add(x);

                if (proc == ProcId.EditText)
                {
                    // Relies on every EditText operation being a Tp_TextWatermarkEO; any other
                    // type makes the cast throw.
                    var m = ((Tp_TextWatermarkEO) proc2).Text.Macros();
                    foreach (var x in m)
                        hashset.Add(x);
                }
            });

            EnumAllEditOperations(m_Object.EditOperSettings, action, false);
            i = hashset;

            return !i.IsNullOrEmpty();
        }

        /// <summary>
        /// Returns false without UI in single-print-job mode or when neither {Copy} nor
        /// {TotalPages} is used. Otherwise it shows a warning naming each such macro and returns
        /// true.
        /// </summary>
        bool GetComparator()
        {
            if (m_Object.ps.singlePrintJob)
                return false;

            if (!MapComparator(out var macros))
                return false;

            // Builds the markup list for the message, one bold macro per line between blank lines.
            // For the set {"{Copy}"} it gives "\n\n<Bold>{Copy}</Bold>\n\n".
            var m = "\n\n";
            foreach (var i in macros)
                m += "<Bold>" + i + "</Bold>\n";
            m += "\n";

            RichMsgBox.Show(
                T._("The following macro(s) will only take effect if the \"Single print job\" mode is activated:") + m +
                T._("Please enable the \"Single print job\" mode before printing. " +
                    "To do this, open Print Conductor Settings → Advanced → Single print job mode → Enabled: Yes."),
                    T._("Warning"),
                ButtonKind.Ok, MessageBoxImage.Warning, null, Flags.SupportHyperlinks
            );

            return true;
        }

        /// <summary>
        /// Asks the user about a file result that needs input, changing res.factoryContainer in
        /// place. Since each block tests a different code, a call opens at most one dialog. def is
        /// true only when a new non-empty password was stored.
        /// </summary>
        void ViewComparator(AccountContainer res, out bool def)
        {
            def = false;
            if (!resolver)
            {
                if (res.factoryContainer == Utils.RC.QueryFormat ||
                    res.factoryContainer == Utils.RC.ReplaceMacros
                )
                {
                    var form = new Candidate()
                    {
                        Owner = this
                    };
                    // The form gets the item's ConcatAlgo() value, the same value the
                    // post-processing log uses to name files.
                    form.AssetBase(res.ConcatAlgo());
                    form.ViewBase();

                    var f = form.InsertBase();

                    switch (f)
                    {
                        // Closing the form runs PrintWatcher with ValidateContainerKeys and marks
                        // the result UserCanceled; a result the switch does not list leaves the
                        // code unchanged.
                        case Candidate.FilterContainerDic.Close:
                            PrintWatcher(StructModelVisitor.ValidateContainerKeys);
                            res.factoryContainer = Utils.RC.UserCanceled;
                            break;

                        case Candidate.FilterContainerDic.Password:
                            if (!form.Password.IsNullOrEmpty())
                            {
                                // srcPwd is created on first use, a password is added only if
                                // absent, and empty entries are filtered out before the list is
                                // reassigned.
                                if (m_Object.srcPwd == null)
                                    m_Object.srcPwd = new List<string>();

                                if (!m_Object.srcPwd.Contains(form.Password))
                                    m_Object.srcPwd.Add(form.Password);

                                m_Object.srcPwd = m_Object.srcPwd.Where(v => v.Length > 0).ToList();

                                def = true;
                            }
                            break;
                    }
                }
            }

            // Only when _Getter is false is a QueryDocumentName result shown in
            // ConfigModelVisitor. Ignore keeps the code and Close cancels it the same way as the
            // password form.
            if (!_Getter)
            {
                if (res.factoryContainer == Utils.RC.QueryDocumentName)
                {
                    var form = new ConfigModelVisitor()
                    {
                        Owner = this
                    };
                    form.ChangeIssuer(res.ConcatAlgo());
                    form.connectionContainer = res.factoryContainer;
                    form.PrintIssuer();

                    var f = form.UpdateIssuer();

                    switch (f)
                    {
                        case ConfigModelVisitor.HelperComparatorConsumer.Ignore:
                            break;

                        case ConfigModelVisitor.HelperComparatorConsumer.Close:
                            PrintWatcher(StructModelVisitor.ValidateContainerKeys);
                            res.factoryContainer = Utils.RC.UserCanceled;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Applies the passed-files action to Completed items and then the failed-files action to
        /// Error items. Both return codes are discarded.
        /// </summary>
        void RestartComparator()
        {
            CompareComparator("Succeed", AccountContainer.Status.Completed, m_Object.passedFilesAction);
            CompareComparator("Failed", AccountContainer.Status.Error, m_Object.failedFilesAction);
        }

        /// <summary>
        /// Applies one post-print action to every FileList item for which EvaluateException(ivk)
        /// holds. Folder and per-item destination errors abort the whole run with their code,
        /// leaving items already handled in their new state. Failures of a single copy, move or
        /// delete are only counted and logged, and the method still returns Ok.
        /// </summary>
        Utils.RC CompareComparator(string info, AccountContainer.Status ivk, Tp_PostProcessFilesAction third)
        {
            // Move/Copy/Delete files
            if (third.action == (Tp_PostProcessFilesAction.Action) (-1)) // Nothing to do
                return Utils.RC.Ok;

            bool needDir = third.action == Tp_PostProcessFilesAction.Action.Move
                           || third.action == Tp_PostProcessFilesAction.Action.Copy;

            // Only Move and Copy need a target folder. A path containing "*" skips the existence
            // check here, and the per-item destination comes from FillList.
            if (needDir)
            {
                if (third.folder.IsNullOrEmpty())
                {
                    config.Error($"Invalid or missing folder path: \"{third.folder}\"");
                    return Utils.RC.ErrorUnvalidDeletingFolder;
                }
                else if (!third.folder.Contains("*") &&
                         !third.folder.FolderExists() && !third.folder.CreateFolder())
                {
                    config.Error($"({third.action}) Can't create output folder: \"{third.folder}\"");
                    return Utils.RC.OutputFolderNotCreated;
                }
            }

            // subfolders collects source root prefixes for empty-folder cleanup, and files is
            // handed to CollectList and InvokeList, which add paths to it.
            var subfolders = new HashSet<string>(); // String is folder
            var files = new HashSet<string>(); // String is file

            int succeed = 0;
            int failed = 0;

            foreach (var item in FileList.Where(m => m.EvaluateException(ivk)))
            {
                string dest = string.Empty;

                if (needDir)
                {
                    var candidate = FillList(third, item.ConcatAlgo(), out dest);
                    if (candidate != Utils.RC.Ok)
                        return candidate;
                }

                // Copy to sub folder or the same folder
                if (m_Object.recurseSubfolders && item.RevertException() > 0)
                {
                    // The length check makes sure something remains after the prefix; a path equal
                    // to its root adds no subfolder.
                    if (needDir && item.RevertException() < item.Path.Length)
                    {
                        string add = item.Path.Substring(item.RevertException()).Trim('/', '\\');
                        dest = LongPath.Combine(dest, add);

                        if (!dest.FolderExists() && !dest.CreateFolder())
                        {
                            config.Error($"({third.action}) Can't create output folder: \"{dest}\"\n");
                            return Utils.RC.OutputFolderNotCreated;
                        }
                    }

                    subfolders.Add(item.Path.Substring(0, item.RevertException()));
                }

                // Do the processing
                switch (third.action)
                {
                    case Tp_PostProcessFilesAction.Action.Copy:
                        if (!CollectList(item, dest, files))
                        {
                            config.Error($"Error copy \"{item.ConcatAlgo()}\" to \"{dest}\"");
                            ++failed;
                        }
                        else
                        {
                            ++succeed;
                        }
                        break;

                    case Tp_PostProcessFilesAction.Action.Move:
                        // A move counts as success only if both the copy and the removal succeed.
                        // Because && short-circuits, a failed copy never removes the source.
                        if (CollectList(item, dest, files) && InvokeList(item, files))
                            ++succeed;
                        else
                        {
                            config.Error($"Error move \"{item.ConcatAlgo()}\" to \"{dest}\"");
                            ++failed;
                        }
                        break;

                    case Tp_PostProcessFilesAction.Action.Delete:
                        if (!InvokeList(item, files))
                        {
                            config.Error($"Error delete \"{item.ConcatAlgo()}\"");
                            ++failed;
                        }
                        else
                        {
                            ++succeed;
                        }
                        break;
                }
            }

            // deleteEmptySubfolders removes empty folders under each recorded root.
            if (third.deleteEmptySubfolders)
                foreach (string sf in subfolders)
                    sf.DeleteAllEmptySubFolders_Logged(config);

            // The same flag also deletes every path collected in files.
            if (third.deleteEmptySubfolders)
                foreach (string fn in files)
                    fn.DeleteFile();

            // An Ok line is logged only when something succeeded and nothing failed. Any failure
            // logs an error with both counts, and an empty selection logs nothing.
            if (succeed > 0 && failed == 0)
            {
                config.Ok($"{info} ({third.action}): {succeed} files processed");
            }
            else if (failed > 0)
            {
                config.Error($"{info} ({third.action}): {succeed} files processed, {failed} failed");
            }

            return Utils.RC.Ok;
        }

        #endregion

        #region Quick Settings

        /// <summary>
        /// Visibility comparator for <code> Grid QuickSettings </code> container.
        /// </summary>
        void CalcComparator(bool beh)
        {
            // When beh is false and the pane is already visible the call does nothing, so passing
            // true forces the grid to be rebuilt from `mapping`.
            if (!beh && QuickSettings_grd.Visibility == Visibility.Visible)
                return;

            NewContainer();

            QuickSettings_grd.Visibility = Visibility.Visible;
            AdditionalPane_spt.Visibility = Visibility.Visible;
            AdditionalPane_row.Height = new GridLength(140);
            AdditionalPane_row.MinHeight = 120;

            QSEditOper_pg.FromList(
                ResolveComparator(mapping)
            );
        }

        #endregion

        #region EditOpearations
        /// <summary>
        /// Opens the clicked button's own context menu just below it; this assumes the button has a
        /// ContextMenu assigned.
        /// </summary>
        void PushComparator(object sender, RoutedEventArgs e)
        {
            if (sender is Button button)
            {
                button.ContextMenu.Placement = PlacementMode.Bottom;
                button.ContextMenu.PlacementTarget = button;
                button.ContextMenu.IsOpen = true;
            }
        }

        /// <summary>
        /// Menu handlers that add a new text, image or barcode watermark row.
        /// </summary>
        void DisableComparator(object sender, RoutedEventArgs e)
        {
            CustomizeComparator(ProcId.EditText);
        }

        void AssetComparator(object sender, RoutedEventArgs e)
        {
            CustomizeComparator(ProcId.EditImage);
        }

        void QueryComparator(object sender, RoutedEventArgs e)
        {
            CustomizeComparator(ProcId.EditBarcode);
        }

        /// <summary>
        /// Collects every section name in `mapping` first and then, for each one, pushes the
        /// matching m_Object procedure data into that EditOperation's options form if both exist.
        /// </summary>
        void InsertComparator()
        {
            var arr = new List<string>();
            var action = new Action<ProcId, string, int, Tp_Base>((id, sec, i, pro) =>
            {
                arr.Add(sec);
            });

            var push = new Action<string>(value =>
            {
                var oper = new EditOperation(value, Utils.RC.WriteErrorLog);
                var form = oper.Options;
                if (form != null && m_Object.TryGetProcByName(oper.Section, out var res))
                    form.SetWatermarkData(res);
            });

            EnumAllEditOperations(mapping, action, false);
            arr.ForEach(push);
        }

        /// <summary>
        /// Renumbers the existing rows from 1 in grid order, then appends one new row of the
        /// requested kind with the next number, shows it selected and saves the grid. For example,
        /// rows numbered 1 and 3 after a deletion become 1 and 2, and the new row gets 3.
        /// </summary>
        void CustomizeComparator(ProcId def)
        {
            int index = 1;
            PropertyItemList rule;
            if (QSEditOper_pg.TryGetItemsList(out var items) && items is PropertyItemList list)
            {
                rule = list;
                foreach (ItemBase item in rule)
                {
                    // The text after the second underscore is the operation name. Rows whose
                    // suffix does not parse as a ProcId keep their section and do not use up a
                    // number.
                    if (Enum.TryParse(item.Section.Substring(item.Section.IndexOfNth("_", 2) + 1),
                            out ProcId proc))
                    {
                        item.Section = MakeSectionName(index++, proc);
                    }
                }
            }
            else
            {
                rule = new PropertyItemList();
            }

            // Only barcode, image and text add a row; any other ProcId leaves the list unchanged
            // apart from the renumbering.
            switch (def)
            {
                case ProcId.EditBarcode:
                    CreateComparator(def, null, rule, MakeSectionName(index++, def));
                    break;

                case ProcId.EditImage:
                    CreateComparator(def, null, rule, MakeSectionName(index++, def));
                    break;

                case ProcId.EditText:
                    CreateComparator(def, null, rule, MakeSectionName(index++, def));
                    break;
            }

            QSEditOper_pg.FromList(rule);
            QSEditOper_pg.SelectLastRow();
            AwakeComparator();
        }

        /// <summary>
        /// Builds grid rows from the "EditOper_" sections of `from`, ordered by WriteComparator. A
        /// null enumeration gives an empty list, and sections for other procedure kinds are
        /// skipped.
        /// </summary>
        PropertyItemList ResolveComparator(in IniFile from)
        {
            PropertyItemList rule = new PropertyItemList();

            List<string> res = from.EnumSections("EditOper_");
            if (res == null)
                return rule;

            WriteComparator(res);

            foreach (var section in res)
            {
                try
                {
                    if (TryGetProcId(section.Substring(section.IndexOfNth("_", 2) + 1), out var proc))
                    {
                        switch (proc)
                        {
                            case ProcId.EditBarcode:
                                CreateComparator(proc, from, rule, section);
                                break;

                            case ProcId.EditImage:
                                CreateComparator(proc, from, rule, section);
                                break;

                            case ProcId.EditText:
                                CreateComparator(proc, from, rule, section);
                                break;
                        }
                    }
                }
                catch
                {
                }
            }

            return rule;
        }

        /// <summary>
        /// Adds one picker row for section task, reading its settings from `from` or creating
        /// defaults with forPrinting set when `from` is null.
        /// </summary>
        void CreateComparator(ProcId asset, IniFile from, PropertyItemList rule, string task)
        {
            switch (asset)
            {
                case ProcId.EditBarcode:
                    if (from == null)
                    {
                        // The barcode picker reads from an IniFile, so a new one is filled with a
                        // default barcode watermark under the section name before it is passed by
                        // ref.
                        from = new IniFile();
                        new Tp_BarcodeWatermark()
                        {
                            forPrinting = true
                        }.Set(from, task, "");
                    }
                    rule.AddCustomDialogPicker("", task, "", T._("Barcode watermark"),
                        new CustomDialogData<BarcodeWatermark_PickerControl>(
                            ref from, task, m_Object));
                    break;

                case ProcId.EditImage:
                    rule.AddImageWatermarkPicker("", task, "", T._("Image watermark"),
    (from == null ? new Tp_ImageWatermark { forPrinting = true } : Tp_ImageWatermark.FromIni(from, task, "")));
                    break;

                case ProcId.EditText:
                    // This local `config` hides the window's logging field of the same name inside
                    // this case.
                    Tp_TextWatermark config = (from == null ? new Tp_TextWatermark { forPrinting = true } : Tp_TextWatermark.FromIni(from, task, ""));
                    var picker = rule.AddTextWatermarkPicker("", task, "", T._("Text watermark"), config);

                    // Adds a "Numbering for Lists" macro group to the text picker. Its names match
                    // the macros that SelectComparator and ReflectComparator search for.
                    picker.AdditionalMacros = new List<Tuple<string, object>>(2)
                    {
                        null,
                        new Tuple<string,object>(T._("Numbering for Lists"), new Tuple<string,object> [] {
                            new Tuple<string,object>(T._("Total pages in the List"), "TotalPages"),
                            new Tuple<string,object>(T._("Consecutive page number in the List"), "ConsecutivePageNo"),
                            null,
                            new Tuple<string,object>(T._("Current List number"), "SetNo"),
                            new Tuple<string,object>(T._("Total number of Lists"), "SetNumber"),
                        }),
                    };
            
                    break;
            }
        }

        /// <summary>
        /// Moves the selected row up one place. i &gt; 0 rejects both the top row and a row not
        /// found (-1). The grid is then reloaded, the row reselected and the new order saved.
        /// </summary>
        void PublishComparator(object sender, RoutedEventArgs e)
        {
            if (QSEditOper_pg.TryGetSelectedRow(out var task, out var items))
            {
                int i = items.IndexOf(task);
                if (i > 0)
                {
                    items.Remove(task);
                    items.Insert(i - 1, task);
                    QSEditOper_pg.FromList(items);
                    QSEditOper_pg.SelectRow(task);
                    AwakeComparator();
                }
            }
        }

        /// <summary>
        /// Moves the selected row down one place. The bounds check rejects a missing row and the
        /// last row.
        /// </summary>
        void SetComparator(object sender, RoutedEventArgs e)
        {
            if (QSEditOper_pg.TryGetSelectedRow(out var task, out var items))
            {
                int i = items.IndexOf(task);
                if (i != -1 && i < items.Count - 1)
                {
                    items.Remove(task);
                    items.Insert(i + 1, task);
                    QSEditOper_pg.FromList(items);
                    QSEditOper_pg.SelectRow(task);
                    AwakeComparator();
                }
            }
        }

        void CallComparator(object sender, RoutedEventArgs e)
        {
            DeleteComparator();
        }

        /// <summary>
        /// Deletes the selected row and saves the grid. It returns false when no row was removed,
        /// so callers can tell whether anything changed.
        /// </summary>
        bool DeleteComparator()
        {
            if (QSEditOper_pg.TryDeleteSelectedRow(out var item))
            {
                string section = item.Section;
                AwakeComparator();
                return true;
            }
            return false;
        }

        /// <summary>
        /// The Delete key is marked handled only when a row was actually removed, so otherwise the
        /// key keeps its normal behaviour.
        /// </summary>
        private void SelectedRow_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                if (DeleteComparator())
                    e.Handled = true;
            }
        }

        /// <summary>
        /// Sorts section names in place by three keys: the single character after the first
        /// underscore read as a digit, then two characters after the second underscore read as a
        /// number, and then length. Unparsable keys count as 0. For example, "EditOper_1_…" sorts
        /// before "EditOper_2_…".
        /// </summary>
        static void WriteComparator(List<string> res)
        {
            try
            {
                res.Sort((first, second) =>
                {
                    int sectionNumber1 =
                        int.TryParse(first.Substring(first.IndexOfNth("_", 1) + 1, 1), out var value)
                            ? value
                            : 0;
                    int sectionNumber2 = int.TryParse(second.Substring(second.IndexOfNth("_", 1) + 1, 1),
                        out var num5)
                        ? num5
                        : 0;
                    if (sectionNumber1 != sectionNumber2)
                        return sectionNumber1.CompareTo(sectionNumber2);
                    int id1 = int.TryParse(first.Substring(first.IndexOfNth("_", 2) + 1, 2), out var num7)
                        ? num7
                        : 0;
                    int id2 = int.TryParse(second.Substring(second.IndexOfNth("_", 2) + 1, 2), out var num8)
                        ? num8
                        : 0;
                    if (id1 != id2)
                        return id1.CompareTo(id2);

                    return first.Length.CompareTo(second.Length);
                });
            }
            catch
            {
            }
        }

        /// <summary>
        /// Any watermark data change in the grid is saved at once.
        /// </summary>
        public void PG_WatermarkDataChanged(object sender, RoutedEventArgs e)
        {
            AwakeComparator();
        }

        /// <summary>
        /// Refreshes the open watermark forms from the sections currently in `mapping`, then writes
        /// the grid rows back into `mapping`.
        /// </summary>
        void AwakeComparator()
        {
            InsertComparator();
            QSEditOper_pg.ToIni(mapping);
        }
        #endregion
    }
}
