/*
 * Handles the file list's commands, mouse input and drag-and-drop on this window. Button handlers
 * act on the selected AccountContainer, and two handlers add a column through a dialog after
 * picking a free numeric id. Drag reordering is a small state machine in m_Val. A press on a row
 * records the start point in _Schema. A move past the system drag distance calls FillThread, which
 * builds adorners, attaches the drag-over, enter and leave handlers for the length of the blocking
 * DoDragDrop, then removes them. Drops are handled by ListThread: virtual file contents, shell
 * file paths, or rows dragged within the list.
 */
namespace PrintConductor.Messages
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Documents;
    using System.Windows.Input;
    using System.Windows.Media;
    using Utils;
    using Utils.Controls;
    using PrintConductor.Common;
    using PrintConductor.Consumers;
    using PrintConductor.Visitors;

    public partial class TaskMessage : Window, INotifyPropertyChanged
    {
        //----------------------------------------------------------------------
        private void DeleteThread(object sender, System.Windows.RoutedEventArgs e)
        {
            // The cast yields null when nothing is selected, so the handler then does nothing;
            // SelectedItem is the first selected item, so only one item is ever passed on.
            var param = this.FileList_view.SelectedItem as AccountContainer;
            if (param != null)
            {
                this.CallThread(param);
            }
        }

        //----------------------------------------------------------------------
        private void AwakeThread(object sender, System.Windows.RoutedEventArgs e)
        {
            var param = this.FileList_view.SelectedItem as AccountContainer;
            if (param != null)
            {
                // Uses the same selection rule as the delete handler but passes the item to
                // InitComparator.
                this.InitComparator(param);
            }
        }

        //----------------------------------------------------------------------
        private void VisitThread(object sender, System.Windows.RoutedEventArgs e)
        {
            // The event arguments and the selection are not used here; the call is forwarded as
            // is.
            this.RevertThread();
        }

        //----------------------------------------------------------------------
        private void RegisterThread(object sender, System.Windows.RoutedEventArgs e)
        {
            this.ValidateContainer();
        }

        //----------------------------------------------------------------------
        private void NewThread(object sender, System.Windows.RoutedEventArgs e)
        {
            this.AddContainer();
        }

        //----------------------------------------------------------------------
        private void LoginThread(object sender, System.Windows.RoutedEventArgs e)
        {
            this.ConcatContainer();
        }

        //----------------------------------------------------------------------
        private void RateThread(object sender, System.Windows.RoutedEventArgs e)
        {
            var param = this.FileList_view.SelectedItem as AccountContainer;
            if (param != null)
            {
                // The index is looked up in the backing FileList, so an item that is selected but
                // no longer in that list is skipped by the -1 check.
                int filter = this.FileList.IndexOf(param);
                if (filter != -1)
                {
                    this.SetupComparator();
                    // The new item takes the selected item's index, which pushes the selected item
                    // one row down; selecting row 3 puts the new item at 3 and the old one at 4.
                    this.FileList.Insert(filter, AccountContainer.PushException());
                    // The view is refreshed by hand after FileList changes, and CountThread runs
                    // only after the insert.
                    this.FileList_view.Items.Refresh();
                    this.CountThread();
                }
            }
        }

        //----------------------------------------------------------------------
        private void CheckThread(object sender, System.Windows.RoutedEventArgs e)
        {
            var param = this.FileList_view.SelectedItem as AccountContainer;
            if (param != null)
            {
                // Archive wins when it has text; an empty or null Archive falls back to the path
                // from ConcatAlgo, and the window handle goes to ExploreFile as owner.
                if (Utils.StringExtensions.IsNullOrEmpty(param.Archive))
                {
                    Win32.ExploreFile(this.GetWindowHandle(), param.ConcatAlgo());
                }
                else
                {
                    Win32.ExploreFile(this.GetWindowHandle(), param.Archive);
                }
            }
        }

        //----------------------------------------------------------------------
        private void StopThread(object sender, System.Windows.RoutedEventArgs e)
        {
            // Finds the smallest positive id missing from ConnectThread's list; setting i to -1
            // restarts the scan at 0 each time the candidate is bumped, so the list needs no
            // order. For ids {2, 1, 4}: 1 matches, becomes 2, a rescan matches 2, becomes 3, and a
            // last scan finds no match, giving 3.
            int messageId = 1;
            var model = this.ConnectThread();
            if (model != null)
            {
                for (int i = 0; i < model.Count; i++)
                {
                    if (messageId == model[i])
                    {
                        messageId++;
                        i = -1;
                    }
                }
            }

            // The column from CancelThread must carry GridViewColumnTagData whose data is a
            // FileListColumn; otherwise the handler stops without opening a dialog.
            var hdr = this.CancelThread(null, messageId).Header as GridViewColumnHeader;
            if (hdr != null)
            {
                if (hdr.Tag is GridViewColumnTagData gridViewColumnTagData2)
                {
                    if (!(gridViewColumnTagData2.data is FileListColumn cleanProvider))
                    {
                        return;
                    }

                    var window = new DicModelVisitor(cleanProvider)
                    {
                        Owner = this
                    };
                    // ShowDialog returns a nullable bool, so only an explicit true counts as
                    // accepted; false and null both pass the same id to DefineThread.
                    if (window.ShowDialog() == true)
                    {
                        this.SortThread(cleanProvider);
                    }
                    else
                    {
                        this.DefineThread(messageId);
                    }
                }
            }
        }

        //----------------------------------------------------------------------
        private void InstantiateThread(object sender, System.Windows.RoutedEventArgs e)
        {
            // Same free-id search as the other column handler, here over the list from MoveThread.
            int messageId = 1;
            var model = this.MoveThread();
            if (model != null)
            {
                for (int i = 0; i < model.Count; i++)
                {
                    if (messageId == model[i])
                    {
                        messageId++;
                        i = -1;
                    }
                }
            }

            var hdr = this.PostThread(null, messageId).Header as GridViewColumnHeader;
            if (hdr != null)
            {
                if (hdr.Tag is GridViewColumnTagData gridViewColumnTagData5)
                {
                    if (!(gridViewColumnTagData5.data is FileListColumn cleanProvider))
                    {
                        return;
                    }

                    var window = new PrintConductor.Common.Decorator(cleanProvider)
                    {
                        Owner = this
                    };
                    if (window.ShowDialog() == true)
                    {
                        this.SortThread(cleanProvider);
                        // On acceptance this handler also refreshes the view after SortThread,
                        // while the cancel path passes the id to FindThread.
                        this.FileList_view.Items.Refresh();
                    }
                    else
                    {
                        this.FindThread(messageId);
                    }
                }
            }
        }

        //----------------------------------------------------------------------
        private void PopThread(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Any exception in this handler is swallowed, so a failed hit test or lookup leaves
            // the click unhandled instead of propagating.
            try
            {
                var listView = sender as ListView;
                if (listView != null)
                {
                    // Walks up from the clicked visual to its row; clicks on a header or on empty
                    // space find no row and do nothing.
                    var listViewItem = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>();
                    if (listViewItem != null)
                    {
                        var param = this.FileList_view.ItemContainerGenerator.ItemFromContainer(listViewItem) as AccountContainer;
                        if (param != null)
                        {
                            // The clicked column decides the action: "Name" goes to CallThread, as
                            // the delete handler does, and every other column goes to
                            // InitComparator.
                            if (listView.IsColumnClickedByTagName("Name"))
                            {
                                this.CallThread(param);
                            }
                            else
                            {
                                this.InitComparator(param);
                            }
                            // The event is marked handled only when an item was acted on.
                            e.Handled = true;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        //----------------------------------------------------------------------
        private void OrderThread(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Pause is switched on first; in this handler it is switched off again only when the
            // click lands on empty space in a non-empty list.
            this.FileList_view.TrySetPause(true);
            var container = e.OriginalSource as DependencyObject;
            if (container == null)
            {
                return;
            }

            // Presses on a column header return at once, so sorting or resizing never starts a
            // selection or a drag.
            var param = container.FindVisualAncestor<GridViewColumnHeader>();
            if (param != null)
            {
                return;
            }

            // Extended mode is restored on every press because an earlier press may have left the
            // list in Multiple mode.
            if (this.FileList_view.SelectionMode != System.Windows.Controls.SelectionMode.Extended)
            {
                this.FileList_view.SelectionMode = System.Windows.Controls.SelectionMode.Extended;
            }

            var listViewItem = container.FindVisualAncestor<ListViewItem>();

            // Hit-Test прошли успешно: необходимо выбрать item
            if (listViewItem != null)
            {
                // Marks a possible drag and stores the press point; InvokeThread measures later
                // moves against _Schema.
                this.m_Val = TaskMessage.StubModel.DragReady;
                this._Schema = e.GetPosition(null);
                // Pressing an already selected row inside a larger selection switches to Multiple
                // mode, so the group is not reduced to one row the way Extended mode would;
                // FillThread later forces the pressed row selected.
                if (listViewItem.IsSelected && this.FileList_view.SelectedItems.Count > 1)
                {
                    this.FileList_view.SelectionMode = System.Windows.Controls.SelectionMode.Multiple;
                    return;
                }
            }
            else
            {
                // A press on empty space clears the selection and, if the list has rows, enters
                // Selecting state.
                this.FileList_view.UnselectAll();
                if (this.FileList_view.Items.Count > 0)
                {
                    this.m_Val = TaskMessage.StubModel.Selecting;
                    this.FileList_view.TrySetPause(false);
                }
            }
        }

        //----------------------------------------------------------------------
        private void CollectThread(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Resets the state to Idle, so a later move no longer starts a drag.
            this.m_Val = TaskMessage.StubModel.Idle;
        }

        //----------------------------------------------------------------------
        private void InvokeThread(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Only moves that follow a press on a row, which set DragReady, can start a drag.
            if (this.m_Val != TaskMessage.StubModel.DragReady)
            {
                return;
            }

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                var facade = e.GetPosition(null);
                // The drag starts once the pointer has moved further than the system minimum on
                // either axis; with a minimum of 4, a move from (100,50) to (103,55) starts it
                // because Y changed by 5.
                if (Math.Abs(facade.X - this._Schema.X) > System.Windows.SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(facade.Y - this._Schema.Y) > System.Windows.SystemParameters.MinimumVerticalDragDistance)
                {
                    // AccountContainer is passed as the type argument that FlushComparator uses
                    // for the sort key.
                    this.FillThread<AccountContainer>(e);
                }
            }
        }

        //----------------------------------------------------------------------
        private void FillThread<T>(MouseEventArgs res)
        {
            // The move must start over a row; over empty space no drag begins.
            var listViewItem = ((DependencyObject)res.OriginalSource).FindVisualAncestor<ListViewItem>();
            if (listViewItem == null)
            {
                return;
            }

            // The row under the pointer is selected so it is always part of the dragged set.
            listViewItem.IsSelected = true;
            // The selection is ordered by FlushComparator's key, not by the order the items were
            // selected, so the dragged group keeps a stable order.
            var accountDic = (from AccountContainer item in FileList_view.SelectedItems
                              orderby this.FlushComparator<T>(item)
                              select item).ToList();

            // Проверить, сортирован ли список по критерию
            if (((GridView)this.FileList_view.View).IsListSorted(null))
            {
                // No drag starts while the grid is sorted; only the selection is rebuilt, in key
                // order, after SetupComparator.
                this.SetupComparator();
                this.FileList_view.SelectedItems.Clear();
                foreach (var facade in accountDic)
                {
                    this.FileList_view.SelectedItems.Add(facade);
                }

                return;
            }

            // Получить изображения перетаскиваемых элементов
            this.ResetThread(accountDic);

            // Подписаться на события перетаскивания
            this.FileList_view.PreviewDragOver += this.DestroyThread;
            // These handlers are attached only for this drag: DoDragDrop blocks until the drop or
            // cancel, so the detach lines below run only after it ends.
            this.FileList_view.DragLeave += this.ManageThread;
            this.FileList_view.DragEnter += this.SetupThread;

            // Определить контейнер данных
            var dataObject = new DataObject("dndFormat", accountDic);
            // Cleared before each drag; ManageThread sets it when the pointer leaves the list, and
            // InterruptThread then cancels the drag.
            this.strategy = false;

            // The ordered list travels under the custom "dndFormat" key, which ListThread and the
            // enter and leave handlers read back.
            DragDrop.DoDragDrop(this.FileList_view, dataObject, System.Windows.DragDropEffects.Move);

            // Перетаскивание завершено, отменить регистрацию всех event
            this.FileList_view.PreviewDragOver -= this.DestroyThread;
            this.FileList_view.DragLeave -= this.ManageThread;
            this.FileList_view.DragEnter -= this.SetupThread;

            // Явно remove и очистить adorner
            for (int i = 0; i < this._Setter.Count; i++)
            {
                // Each adorner leaves the adorner layer and its slot is cleared; the list is then
                // emptied so the next drag starts with none.
                this.collection.Remove(this._Setter[i]);
                this._Setter[i] = null;
            }

            this._Setter.Clear();

            // Сброс состояния перетаскивания
            this.m_Val = TaskMessage.StubModel.Idle;
        }

        //----------------------------------------------------------------------
        private void ListThread(object sender, DragEventArgs e)
        {
            // Drop sources are checked in order: virtual file contents, then shell file paths,
            // then rows dragged within this list.
            if (e.Data.GetDataPresent("FileGroupDescriptor"))
            {
                try
                {
                    // Shows the loading status and panel, and DoEvents lets the UI repaint before
                    // the blocking work; the finally block restores both on every exit, early
                    // returns included.
                    this.PrintWatcher(TaskMessage.StructModelVisitor.Loading);
                    LoadFilesPanelVisible = Visibility.Visible;
                    Utils.Func.DoEvents();

                    // Names come from FileGroupDescriptor and streams from FileContents; they are
                    // paired by index, so filenames[i] belongs to attachments[i].
                    var m_mRealization = new RecordModel(e.Data);
                    var filenames = m_mRealization.GetData("FileGroupDescriptor") as string[];
                    if (filenames == null)
                    {
                        config.MoveProperty("FileGroupDescriptor returns an invalid value");
                        return;
                    }

                    var attachments = (MemoryStream[])m_mRealization.GetData("FileContents");
                    if (filenames.Length == 0)
                    {
                        config.Warning("No files dragged from Outlook");
                        return;
                    }

                    config.Warning(string.Format("Try to load {0} file(s) dragged from Outlook", filenames.Length));

                    // Prepare для получения файлов
                    var dir = HelperComparator.DefineUtils(m_Facade._FactoryComparator);
                    // A false result from folder creation ends the drop; the finally block still
                    // hides the panel.
                    if (FSExtensions.CreateFolder_Logged(dir, config, null) == false)
                    {
                        return;
                    }

                    List<FieldContainer> mails = new List<FieldContainer>();

                    // With rulesComparator on, each file is first written to the temp folder and
                    // then copied into dir; otherwise it is written straight into dir under a
                    // unique name.
                    if (m_Facade.rulesComparator)
                    {
                        // Paths of list items flagged _ProxyContainer are gathered before
                        // DeleteFiles clears the top level of dir, and watcher.MoveList is passed
                        // to it as a delegate.
                        var watcher = new StructWatcher() { refWatcher = new HashSet<string>() };
                        foreach (AccountContainer c in this.FileList)
                        {
                            if (c._ProxyContainer)
                            {
                                watcher.refWatcher.Add(FSExtensions.NormalizePath_Upper(c.ConcatAlgo()));
                            }
                        }

                        FSExtensions.DeleteFiles(dir, "*.*",
                            System.IO.SearchOption.TopDirectoryOnly, watcher.MoveList);

                        for (int i = 0; i < filenames.Length; i++)
                        {
                            var filename = filenames[i];
                            var dataBytes = attachments[i];
                            // Characters unsafe for a file name are replaced by '_' before the
                            // stream is written to the temp folder.
                            var filePath = LongPath.Combine(m_Object.TempFolderPath, FSExtensions.MakeSafeFilename(filename, '_'));
                            using (var writer = LongFile.Create(filePath))
                            {
                                dataBytes.WriteTo(writer);
                            }

                            var content = new FieldContainer() { m_DescriptorContainer = true };

                            // Only Msg and Eml files go through CompareContainer, which fills
                            // invocationContainer; for Msg with a non-blank readerDevice the temp
                            // file is renamed to that text plus the original extension.
                            if (m_Object.fileInfo.GetFileType(filePath, out FileType fileType, false) == RC.OK)
                            {
                                if (fileType == FileType.Msg || fileType == FileType.Eml)
                                {
                                    string readerDevice;
                                    if (CompareContainer(filePath, out content.invocationContainer, out readerDevice))
                                    {
                                        if (fileType == FileType.Msg && !string.IsNullOrWhiteSpace(readerDevice))
                                        {
                                            string newPath = LongPath.Combine(m_Object.TempFolderPath,
                                                FSExtensions.MakeSafeFilename(readerDevice, '_')
                                                + LongPath.GetExtension(filePath));

                                            // The rename is skipped when the paths are already
                                            // equal; on success filePath follows the new name, so
                                            // the copy below uses it.
                                            if (!FSExtensions.IsPathEquals(filePath, newPath))
                                            {
                                                if (FSExtensions.RenameFile_Logged(filePath, newPath, ExistingFileMode.Overwrite, config, null))
                                                {
                                                    content.predicateContainer = newPath;
                                                    config.Info("The file has been renamed to the exact name corresponding to the mail-subject: \"" +
                                                        LongPath.GetFileName(filePath) + "\" -> \"" + 
                                                        LongPath.GetFileName(newPath) + "\"");
                                                    filePath = newPath;
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // The target is dir plus the final file name; the copy in MakeUnique
                            // mode takes this path by ref and may change it, so the stored path is
                            // the real copy's, and files that fail to copy are left out of mails.
                            content.predicateContainer = LongPath.Combine(dir, LongPath.GetFileName(filePath));

                            if (FSExtensions.CopyFile_Logged(filePath, ref content.predicateContainer, FSExtensions.CopyFileMode.MakeUnique, config, null))
                            {
                                mails.Add(content);
                            }
                        }
                    }
                    else
                    {
                        for (int i = 0; i < filenames.Length; i++)
                        {
                            var filename = filenames[i];
                            var dataBytes = attachments[i];
                            // Written straight into dir; MakeFilenameUnique keeps a second drop of
                            // the same name from landing on the first file.
                            var filePath = FSExtensions.MakeFilenameUnique(LongPath.Combine(dir, FSExtensions.MakeSafeFilename(filename, '_')));
                            using (var writer = LongFile.Create(filePath))
                            {
                                dataBytes.WriteTo(writer);
                            }

                            var content = new FieldContainer()
                            {
                                predicateContainer = filePath,
                                m_DescriptorContainer = true
                            };

                            // invocationContainer is filled only when IsMailDeliveryTimeVisible is
                            // set and the file is detected as Msg or Eml.
                            if (IsMailDeliveryTimeVisible && m_Object.fileInfo.GetFileType(filePath, out FileType fileType, false) == RC.OK)
                            {
                                if (fileType == FileType.Msg || fileType == FileType.Eml)
                                {
                                    content.invocationContainer = RestartContainer(filePath);
                                }
                            }

                            mails.Add(content);
                        }
                    }

                    // Невозможно выполнить операцию, список файлов пуст
                    if (mails.IsEmpty())
                    {
                        return;
                    }

                    // Appends with a directory length of 0; a positive count of added items
                    // triggers InvokeContainer and a log line.
                    var accountInfo = this.MoveContainer<FieldContainer>(TaskMessage.HTMLToken.Append, mails, null, 0);
                    if (accountInfo > 0)
                    {
                        this.InvokeContainer();
                        config.Info(string.Format("DnD-Outlook:Loaded {0} file(s) to the list", accountInfo));
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while loading virtual files is logged and not rethrown.
                    config.Error("DnD: " + ex.ToString());
                }
                finally
                {
                    LoadFilesPanelVisible = Visibility.Collapsed;
                    this.PrintWatcher(TaskMessage.StructModelVisitor.Ready);
                }
            }
            else if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Each dropped path is converted with GetLongPathName before it is added.
                var effects = (string[])e.Data.GetData(DataFormats.FileDrop);
                List<string> dt = new List<string>();
                foreach (string s in effects)
                {
                    dt.Add(Win32.GetLongPathName(s));
                }

                if (dt.IsEmpty())
                {
                    return;
                }

                config.ExcludeProperty("Drag-n-Drop files recieved", false);
                // minDirLen is the length of the first file's directory, for example 7 for
                // C:\Docs\a.pdf; it stays 0 if getting the directory throws.
                int minDirLen = 0;
                try
                {
                    minDirLen = LongPath.GetDirectoryName(dt[0]).Length;
                }
                catch { }

                var filter = this.MoveContainer<string>(TaskMessage.HTMLToken.Append, dt, null, minDirLen);
                if (filter > 0)
                {
                    this.InvokeContainer();
                    config.ExcludeProperty(string.Format("DnD-FS:Loaded {0} file(s) to the list", filter), true);
                }
            }
            else if (e.Data.GetDataPresent("dndFormat")) // for DnD inner List
            {
                // The list placed by FillThread, already in key order.
                var model = e.Data.GetData("dndFormat") as List<AccountContainer>;
                var listViewItem = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>();

                // Вставить перед целевым элементом или в конец
                if (listViewItem != null)
                {
                    var param = this.FileList_view.ItemContainerGenerator.ItemFromContainer(listViewItem) as AccountContainer;
                    if (param != null)
                    {
                        // Positions of the first dragged row and of the target; a move happens
                        // only when both are found, they differ, and the target is not one of the
                        // dragged rows.
                        int facade = this.FileList_view.Items.IndexOf(model[0]);
                        int optimizer = this.FileList_view.Items.IndexOf(param);

                        if (facade >= 0 && optimizer >= 0 && facade != optimizer && !model.Contains(param))
                        {
                            // True when the group moves downward, which decides whether it lands
                            // after or before the target.
                            var container = facade < optimizer;

                            // Удалить перетаскиваемые элементы
                            foreach (var v in model)
                            {
                                this.FileList.Remove(v);
                            }

                            // The target's index is read again because removing rows above it
                            // shifts it up.
                            optimizer = this.FileList_view.Items.IndexOf(param);

                            foreach (var v in model)
                            {
                                // Rows A,B,C,D, dragging [A] onto C: after removal C is at 1 and A
                                // goes to 2, giving B,C,A,D. Dragging [D] onto B: A,B,C with B at
                                // 1, D goes to 1, giving A,D,B,C. Each later insert follows the
                                // previous one, keeping the group's order.
                                if (container)
                                {
                                    this.FileList.Insert(++optimizer, v);
                                }
                                else
                                {
                                    this.FileList.Insert(optimizer++, v);
                                }
                            }
                        }
                    }
                }

                // Добавить в конец
                else
                {
                    // A drop outside any row moves each dragged item to the end, in group order.
                    foreach (var v in model)
                    {
                        this.FileList.Remove(v);
                        this.FileList.Add(v);
                    }
                }

                // re-выбор
                this.FileList_view.SelectedItems.Clear();
                // The moved rows are selected again, so the selection follows them to their new
                // place.
                foreach (var v in model)
                {
                    this.FileList_view.SelectedItems.Add(v);
                }

                this.FileList_view.Items.Refresh();
            }
        }

        //----------------------------------------------------------------------
        private void SetupThread(object sender, DragEventArgs e)
        {
            if (!e.Data.GetDataPresent("dndFormat") || sender == e.Source)
            {
                e.Effects = System.Windows.DragDropEffects.None;
            }

            // Entering a row that is not being dragged saves its Background in Tag and shows a
            // fixed highlight; ManageThread puts the saved brush back on leave.
            var listViewItem = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>();
            if (listViewItem != null)
            {
                var param = listViewItem.Content as AccountContainer;
                if (param != null)
                {
                    var filter = e.Data.GetData("dndFormat") as List<AccountContainer>;
                    if (filter != null && !filter.Contains(param))
                    {
                        listViewItem.Tag = listViewItem.Background;
                        listViewItem.Background =
                              new SolidColorBrush(Utils.Func.ToColor(0xFF98DDFB));
                    }
                }
            }
        }

        //----------------------------------------------------------------------
        private void ManageThread(object sender, DragEventArgs e)
        {
            // When the pointer leaves the list's content bounds, strategy is set so
            // InterruptThread cancels the drag.
            if (e.OriginalSource == this.FileList_view)
            {
                Point point = e.GetPosition(this.FileList_view);
                var element = VisualTreeHelper.GetContentBounds(this.FileList_view);
                if (!element.Contains(point))
                {
                    this.strategy = true;
                    e.Handled = true;
                }
            }

            var listViewItem = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>();
            if (listViewItem != null)
            {
                var param = listViewItem.Content as AccountContainer;
                if (param != null)
                {
                    var filter = e.Data.GetData("dndFormat") as List<AccountContainer>;
                    // The brush is restored only from a Tag that was filled on enter.
                    if (filter != null && !filter.Contains(param) && listViewItem.Tag != null)
                    {
                        listViewItem.Background = listViewItem.Tag as System.Windows.Media.Brush;
                    }
                }
            }
        }

        //----------------------------------------------------------------------
        private void ResetThread(List<AccountContainer> param)
        {
            // The adorner layer and the adorner list are created on the first drag and reused
            // after that.
            if (this.collection == null)
            {
                this.collection = AdornerLayer.GetAdornerLayer(this.FileList_view);
            }

            if (this._Setter == null)
            {
                this._Setter = new List<DragAdorner>();
            }

            foreach (var v in param)
            {
                var listViewItem = this.FileList_view.ItemContainerGenerator.ContainerFromItem(v) as ListViewItem;
                if (listViewItem != null)
                {
                    // Each row with a generated container gets a 65% opaque image of itself; rows
                    // whose container is not generated get no adorner.
                    var facade = new DragAdorner(listViewItem,
                        listViewItem.RenderSize, new VisualBrush(listViewItem))
                    {
                        Opacity = 0.65
                    };

                    this.collection.Add(facade);
                    this._Setter.Add(facade);
                }
            }
        }

        //----------------------------------------------------------------------
        private void InterruptThread(object sender, QueryContinueDragEventArgs e)
        {
            // Once strategy is set, the next query cancels the drag and marks the event handled.
            if (this.strategy)
            {
                e.Action = DragAction.Cancel;
                e.Handled = true;
            }
        }

        //----------------------------------------------------------------------
        private void DestroyThread(object sender, DragEventArgs e)
        {
            foreach (var facade in this._Setter)
            {
                // Adorners follow the pointer: X is the pointer's position in the list, and Y is
                // the pointer's vertical travel since the press plus 1.3 row heights; a press at
                // Y=200, pointer at 260 and rows 20 high give 260-200+26 = 86.
                facade.OffsetLeft = e.GetPosition(this.FileList_view).X;
                facade.OffsetTop = e.GetPosition(this).Y - this._Schema.Y + (facade.AdornedElement.RenderSize.Height * 1.3);
            }
        }
    }
}
