/*
 * Lets the user open, reorder and load files in the Advisor window's file list, and add numbered
 * columns through dialogs. A press on a row (CollectMapping) records a press state and point. A
 * later mouse move (StopMapping) starts the drag in CancelMapping, which runs a blocking
 * DoDragDrop. While that call runs, the drag-enter, drag-over, drag-leave and query-continue
 * handlers highlight rows, auto-scroll, move ghost adorners and cancel the drag once the pointer
 * leaves the list. CheckMapping handles the drop for three data formats: rows from this list,
 * files from the file system, and mail files from Outlook. The press state, the cancel flag, the
 * adorner list and the scroll step are fields shared by these handlers.
 */
namespace PrintConductor.Structs
{
    using Classes;
    using Common;
    using PrintConductor.Definitions;
    using PrintConductor.Schemes;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.ComponentModel;
    using System.IO;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Documents;
    using System.Windows.Input;
    using System.Windows.Media;
    using Utils;
    using Utils.Controls;

    public partial class Advisor : Window, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        /// <summary>
        /// Opens one list item. Nothing is opened unless RegisterSingleton reports success.
        /// </summary>
        private void PostMapping(VisitorWrapper ident)
        {
            if (ident.RegisterSingleton() != RC.SUCCESS)
            {
                return;
            }
            // An item that lives inside an archive is first extracted into the event's temp
            // folder, using the entry path from ConcatReg and the source password, and the
            // extracted copy is opened. If extraction fails, nothing is opened.
            if (ident.Archive.IsNullOrEmpty() == false)
            {
                string path;
                if (Archive.ExtractFileToTemp(ident.Archive, ident.ConcatReg(), this.m_Event.TempFolderPath, out path, new Archive.ExtractFileParam {
                    srcPwd = this.m_Event.srcPwd}) != RC.SUCCESS)
                {
                    return;
                }
                Win32.ShellExecute(path);
            }
            else
            {
                Win32.ShellExecute(ident.ConcatReg());
            }
        }

        /// <summary>
        /// Opens the selected item through PostMapping. It does nothing when the selection is empty
        /// or is not a VisitorWrapper.
        /// </summary>
        private void PrepareMapping(object sender, RoutedEventArgs e)
        {
            VisitorWrapper visitorWrapper;
            if ((visitorWrapper = (this.FileList_view.SelectedItem as VisitorWrapper)) != null)
            {
                this.PostMapping(visitorWrapper);
            }
        }

        private void CalcMapping(object sender, RoutedEventArgs e)
        {
            this.SortWrapper();
        }

        /// <summary>
        /// Mouse-button handler that decides whether this press may later start a drag.
        /// </summary>
        private void CollectMapping(object sender, MouseButtonEventArgs e)
        {
            // The selector helper is paused first. It is resumed below only when the press lands
            // on empty list space and the list has items.
            ListBoxSelector.TrySetPause(this.FileList_view, true);
            DependencyObject source;
            if ((source = e.OriginalSource as DependencyObject) == null)
            {
                return;
            }
            // Presses on a column header are left to the header.
            if (source.FindVisualAncestor<GridViewColumnHeader>() != null)
            {
                return;
            }
            // Restores Extended mode in case an earlier press switched it to Multiple.
            if (this.FileList_view.SelectionMode != SelectionMode.Extended)
            {
                this.FileList_view.SelectionMode = SelectionMode.Extended;
            }
            ListViewItem item;
            if ((item = source.FindVisualAncestor<ListViewItem>()) != null)
            {
                // Records the press state and point that StopMapping checks before it starts a
                // drag.
                this.m_Exception = AnnotationImporter._Parser;

                this._Role = e.GetPosition(this.FileList_view);
                // When the pressed row already belongs to a multi-row selection, Multiple mode
                // stops the click from collapsing the selection to one row, so the whole selection
                // can be dragged.
                if (item.IsSelected && (this.FileList_view.SelectedItems.Count > 1))
                {
                    this.FileList_view.SelectionMode = SelectionMode.Multiple;
                }
                return;
            }
            // A press on empty space clears the selection.
            this.FileList_view.UnselectAll();
            if (this.FileList_view.Items.Count > 0)
            {
                this.m_Exception = AnnotationImporter.m_ConfigurationChange;
                ListBoxSelector.TrySetPause(this.FileList_view, false);
            }
        }

        /// <summary>
        /// Starts dragging the current selection, or only reselects it when the grid reports a
        /// sort.
        /// </summary>
        private void CancelMapping<T>(MouseEventArgs setup)
        {
            ListViewItem listItem;
            if ((listItem = ((DependencyObject)setup.OriginalSource).FindVisualAncestor<ListViewItem>()) == null)
            {
                return;
            }
            // The row under the pointer is added to the selection, so it is always among the
            // dragged items even if the press didn't select it.
            listItem.IsSelected = true;
            // The dragged items are ordered by the integer key from ChangeImporter, so the drop
            // inserts them in that order rather than in click order.
            List<VisitorWrapper> list = Enumerable.ToList<VisitorWrapper>(Enumerable.OrderBy<VisitorWrapper, int>(Enumerable.Cast<VisitorWrapper>(this.FileList_view.SelectedItems), new Func<VisitorWrapper, int>(this.ChangeImporter<T>)));
            bool flag = Utils.Controls.GridViewHelper.IsListSorted((GridView)this.FileList_view.View, null);
            // While the grid reports a sort, no drag starts. Instead ViewStrategy runs and the
            // same items are selected again.
            if (flag)
            {
                this.ViewStrategy();
                this.FileList_view.SelectedItems.Clear();
                foreach (VisitorWrapper item in list)
                {
                    this.FileList_view.SelectedItems.Add(item);
                }
            }
            else
            {
                // DoDragDrop blocks until the drop ends, so the three drag handlers are attached
                // only for this call and detached right after it. The removals work because
                // delegates compare equal by target and method.
                this.InterruptMapping(list);
                this.FileList_view.PreviewDragOver += new DragEventHandler(this.ViewMapping);
                this.FileList_view.DragLeave += new DragEventHandler(this.LogoutMapping);
                this.FileList_view.DragEnter += new DragEventHandler(this.CreateMapping);
                // Resets the auto-scroll counter and step used by SelectMapping, and the cancel
                // flag that LogoutMapping sets and InvokeMapping reads.
                this.@record = 0;
                this.m_Configuration = 1;
                DataObject dataObject = new DataObject("dndFormat", list);
                this.system = false;
                DragDrop.DoDragDrop(this.FileList_view, dataObject, DragDropEffects.Move);
                this.FileList_view.PreviewDragOver -= new DragEventHandler(this.ViewMapping);
                this.FileList_view.DragLeave -= new DragEventHandler(this.LogoutMapping);
                this.FileList_view.DragEnter -= new DragEventHandler(this.CreateMapping);
                // After the drag, whether it was dropped or cancelled, the ghost adorners are
                // removed. The press state is then set to m_Wrapper, the same value PrintMapping
                // sets.
                this.ReadMapping();
                this.m_Exception = AnnotationImporter.m_Wrapper;
            }
        }

        /// <summary>
        /// Handles dropped data by format, in this order of precedence: Outlook virtual files
        /// (FileGroupDescriptor), file-system files (FileDrop), then rows dragged inside this list
        /// (dndFormat).
        /// </summary>
        private void CheckMapping(object sender, DragEventArgs e)
        {
            List<VisitorWrapper> list;
            ListViewItem item;
            if (e.Data.GetDataPresent("FileGroupDescriptor"))
            {

                try
                {
                    List<InfoImporterDef> list2;
                    // The status and the loading panel are shown, and DoEvents lets them paint
                    // before the blocking work. The finally block hides and resets them on every
                    // exit, including the early returns.
                    this.SetupStatus(FilterStrategySerializer.m_FormatterImporter);

                    this.LoadFilesPanelVisible = Visibility.Visible;

                    Func.DoEvents();

                    InvocationImporter dataObject = new InvocationImporter(e.Data);


                    string[] array;
                    if ((array = dataObject.GetData("FileGroupDescriptor") as string[]) == null)
                    {
                        this.m_Utils.RunInstance("FileGroupDescriptor returns an invalid value");
                        return;
                    }

                    // FileContents is read as a stream array parallel to the name array, so entry
                    // i of each describes the same file. Any exception while reading them is
                    // logged by the catch below.
                    MemoryStream[] array2 = (MemoryStream[])dataObject.GetData("FileContents");
                    if (array.Length == 0)
                    {
                        ((IXLogger)this.m_Utils).Warning("No files dragged from Outlook");
                        return;
                    }

                    ((IXLogger)this.m_Utils).Warning(string.Format("Try to load {0} file(s) dragged from Outlook", array.Length));

                    string folder;

                    // The destination folder comes from the creator's settings and must exist or
                    // be created; otherwise nothing is loaded.
                    if ((folder = WriterStrategy.CompareValue(this.creator._ConnectionStrategy)).CreateFolder_Logged(this.m_Utils) == false)
                    {
                        return;
                    }

                    list2 = new List<InfoImporterDef>();
                    // In this mode the folder's top-level files are first deleted as filtered by
                    // TestAuthentication. That predicate holds the upper-cased, normalized paths
                    // of list entries whose _StateWrapper is true. Each mail file is then written
                    // to the temp folder and copied into the folder from there.
                    if (this.creator.m_RepositoryStrategy)
                    {
                        Advisor.DecoratorStatus status = new Advisor.DecoratorStatus();
                        status.m_InterceptorStatus = new System.Collections.Generic.HashSet<string>();
                        foreach (VisitorWrapper wrapper in this.FileList)
                        {
                            if (wrapper._StateWrapper == true)
                            {
                                status.m_InterceptorStatus.Add(FSExtensions.NormalizePath_Upper(wrapper.ConcatReg()));
                            }
                        }


                        folder.DeleteFiles("*.*", System.IO.SearchOption.TopDirectoryOnly, new System.Func<string, bool>(status.TestAuthentication));


                        int index = 0;
                        while (index < array.Length)
                        {
                            string value = LongPath.GetFileName(array[index]);
                            MemoryStream contentStream = array2[index];

                            string text;
                            using (FileStream stream = LongFile.Create(text = LongPath.Combine(this.m_Event.TempFolderPath, value)))
                            {
                                contentStream.WriteTo(stream);
                            }

                            InfoImporterDef infoImporterDef3 = new InfoImporterDef(); 
                            infoImporterDef3.m_SerializerWrapper = true;
                            FileType fileType;
                            // For PDF and XPS files, ResetWrapper fills the item's _FactoryWrapper
                            // and returns a topic. Only XPS files with a nonblank topic are
                            // renamed to that topic, made filename-safe with '_' and keeping the
                            // original extension.
                            if (this.m_Event.fileInfo.GetFileType(text, out fileType, false) == RC.SUCCESS)
                            {
                                if ((fileType == FileType.XPS) || (fileType == FileType.PDF))
                                {
                                    string topic;
                                    if ((this.ResetWrapper(text, out infoImporterDef3._FactoryWrapper, out topic) && (fileType == FileType.XPS)) && !string.IsNullOrWhiteSpace(topic))
                                    {
                                        string str5 = LongPath.Combine(this.m_Event.TempFolderPath, topic.MakeSafeFilename('_') + LongPath.GetExtension(text));
                                        // The rename is skipped when the new path equals the
                                        // current one. On success, text follows the new name so
                                        // that the copy below uses it.
                                        if ((FSExtensions.IsPathEquals(text, str5) == false) && text.RenameFile_Logged(str5, ExistingFileMode.CALL, this.m_Utils))
                                        {
                                            infoImporterDef3.m_ParserWrapper = str5;
                                            ((IXLogger)this.m_Utils).Info("The file has been renamed to the exact name corresponding to the mail-subject: \"" + LongPath.GetFileName(text) + "\" -> \"" + LongPath.GetFileName(str5) + "\"");
                                            text = str5;
                                        }
                                    }
                                }
                            }
                            // The destination is the folder plus the temp file's name.
                            // CopyFile_Logged takes it by ref, so the stored path is whatever the
                            // copy actually wrote, and only files that were copied are added.
                            infoImporterDef3.m_ParserWrapper = LongPath.Combine(folder, LongPath.GetFileName(text));
                            if (text.CopyFile_Logged(ref infoImporterDef3.m_ParserWrapper, FSExtensions.CopyFileMode.m_FormatterImporter, this.m_Utils))
                            {
                                list2.Add(infoImporterDef3);
                            }
                            index++;
                        }
                    }
                    else
                    {
                        // Without that mode, each stream is written straight into the folder under
                        // a unique name, so existing files stay, and every written file is added.
                        int index2 = 0;
                        while (index2 < array.Length)
                        {
                            string value2 = LongPath.GetFileName(array[index2]);
                            MemoryStream contentStream2 = array2[index2];
                            string text2 = LongPath.Combine(folder, value2).MakeFilenameUnique();
                            using (FileStream stream2 = LongFile.Create(text2))
                            {
                                contentStream2.WriteTo(stream2);
                            }
                            InfoImporterDef infoImporterDef4 = new InfoImporterDef();
                            infoImporterDef4.m_ParserWrapper = text2;
                            infoImporterDef4.m_SerializerWrapper = true;
                            // When the mail delivery time column is visible, PDF and XPS files get
                            // _FactoryWrapper from DisableWrapper.
                            if (this.IsMailDeliveryTimeVisible && ((this.m_Event.fileInfo.GetFileType(text2, out FileType type2, false) == RC.SUCCESS) && ((type2 == FileType.XPS) || (type2 == FileType.PDF))))
                            {
                                infoImporterDef4._FactoryWrapper = new DateTime?(this.DisableWrapper(text2));
                            }
                            list2.Add(infoImporterDef4);
                            index2++;
                        }
                    }
                    if (list2.IsEmpty<InfoImporterDef>())
                    {
                        return;
                    }

                    int num2;
                    // CalculateWrapper returns how many items it loaded. CheckWrapper and the log
                    // entry run only when that count is at least one.
                    if ((num2 = this.CalculateWrapper<PrintConductor.Definitions.InfoImporterDef>(CompatSettingNameValues._WindowHelper, list2, null, 0)) > 0)
                    {
                        this.CheckWrapper();
                        ((IXLogger)this.m_Utils).Info(string.Format("DnD-Outlook:Loaded {0} file(s) to the list", num2));
                    }

                }
                catch (Exception ex)
                {
                    ((IXLogger)this.m_Utils).Error("DnD: " + ((object)ex).ToString());
                }
                finally
                {
                    this.LoadFilesPanelVisible = Visibility.Collapsed;
                    this.SetupStatus(FilterStrategySerializer._OutlineEnumerator);
                }
            }
            else
            {
                if (e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    // File-system drop: each path is passed through GetLongPathName before
                    // loading.
                    string[] array3 = (string[])e.Data.GetData(DataFormats.FileDrop);
                    List<string> list3 = new List<string>();
                    string[] array4 = array3;
                    int num2 = 0;
                    while (num2 < array4.Length)
                    {
                        string text3 = array4[num2];
                        list3.Add(Win32.GetLongPathName(text3));
                        num2++;
                    }
                    if (list3.IsEmpty<string>())
                    {
                        return;
                    }
                    this.m_Utils.AwakeInstance("Drag-n-Drop files recieved", false);
                    // The last CalculateWrapper argument is the length of the first file's
                    // directory, for example 7 for C:\Docs\a.pdf. If that path can't be split, it
                    // stays 0, the value the Outlook branch passes.
                    int num3 = 0;
                    try
                    {
                        num3 = LongPath.GetDirectoryName(list3[0]).Length;
                    }
                    catch
                    {
                    }
                    int num4 = this.CalculateWrapper<string>(Advisor.CompatSettingNameValues._WindowHelper, list3, null, num3);
                    if (num4 > 0)
                    {
                        this.CheckWrapper();
                        this.m_Utils.AwakeInstance(string.Format("DnD-FS:Loaded {0} file(s) to the list", num4), true);
                    }
                }
                else if (e.Data.GetDataPresent("dndFormat"))
                {
                    // Internal reorder: the payload is the list that CancelMapping put into the
                    // DataObject.
                    list = (e.Data.GetData("dndFormat") as List<VisitorWrapper>);
                    if ((item = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>()) != null)
                    {
                        VisitorWrapper visitorWrapper;
                        if ((visitorWrapper = (this.FileList_view.ItemContainerGenerator.ItemFromContainer(item) as VisitorWrapper)) != null)
                        {
                            // Positions are read from the view but applied to FileList.
                            // CancelMapping starts a drag only when the grid is not reported as
                            // sorted, and this code relies on that.
                            int num5 = this.FileList_view.Items.IndexOf(list[0]);
                            int num6 = this.FileList_view.Items.IndexOf(visitorWrapper);
                            // The move is skipped when either item is no longer in the view or the
                            // drop lands on one of the dragged items itself.
                            if (num5 >= 0 && num6 >= 0 && num5 != num6 && list.Contains(visitorWrapper) == false)
                            {
                                // flag2 means the items move down. After removal the target's
                                // index is found again. Moving down, the items go after the
                                // target; moving up, they go before it; either way they keep their
                                // drag order. For A B C D E, dragging B onto D leaves A C D E with
                                // D at 2, and B goes in at 3, giving A C D B E. Dragging D onto B
                                // leaves A B C E with B at 1, and D goes in at 1, giving A D B C
                                // E.
                                bool flag2 = num5 < num6;
                                foreach (VisitorWrapper wrapper in list)
                                {
                                    this.FileList.Remove(wrapper);
                                }
                                num6 = this.FileList_view.Items.IndexOf(visitorWrapper);
                                foreach (VisitorWrapper visitorWrapper2 in list)
                                {
                                    if (flag2)
                                    {
                                        this.FileList.Insert(++num6, visitorWrapper2);
                                    }
                                    else
                                    {
                                        this.FileList.Insert(num6++, visitorWrapper2);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Dropped outside any row: each dragged item moves to the end, in drag
                        // order.
                        foreach (VisitorWrapper item2 in list)
                        {
                            this.FileList.Remove(item2);
                            this.FileList.Add(item2);
                        }
                    }
                    // The moved items stay selected, and the view is refreshed to show the new
                    // order.
                    this.FileList_view.SelectedItems.Clear();
                    foreach (VisitorWrapper item3 in list)
                    {
                        this.FileList_view.SelectedItems.Add(item3);
                    }
                    this.FileList_view.Items.Refresh();
                }
            }
        }

        /// <summary>
        /// Drag-enter: data in another format, or a drop onto its own source, gets no effect. A row
        /// that isn't one of the dragged items is highlighted, with its old background kept in Tag
        /// for LogoutMapping to restore.
        /// </summary>
        private void CreateMapping(object sender, DragEventArgs e)
        {
            if (!e.Data.GetDataPresent("dndFormat") || sender == e.Source)
            {
                e.Effects = DragDropEffects.None;
            }
            ListViewItem item;
            if ((item = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>()) != null)
            {
                VisitorWrapper visitorWrapper;
                if ((visitorWrapper = (item.Content as VisitorWrapper)) != null)
                {
                    List<VisitorWrapper> list = e.Data.GetData("dndFormat") as List<VisitorWrapper>;
                    if (list != null && list.Contains(visitorWrapper) == false)
                    {
                        item.Tag = item.Background;
                        item.Background = new SolidColorBrush(Func.ToColor(0xFF98DDFB));
                    }
                }
            }
        }

        /// <summary>
        /// Builds one semi-transparent snapshot adorner per dragged row that has a realized
        /// container, creating the layer and list on first use. Tag holds the sum of earlier row
        /// heights, for example 0, 20 and 40 for three 20-pixel rows, so the ghosts stack. Rows
        /// without a container are skipped and add no height.
        /// </summary>
        private void InterruptMapping(List<VisitorWrapper> init)
        {
            if (this.field == null)
            {
                this.field = AdornerLayer.GetAdornerLayer(this.FileList_view);
            }
            if (this.client == null)
            {
                this.client = new List<DragAdorner>();
            }
            double num = 0.0;
            foreach (VisitorWrapper current in init)
            {
                ListViewItem item;
                if ((item = (this.FileList_view.ItemContainerGenerator.ContainerFromItem(current) as ListViewItem)) != null)
                {
                    DragAdorner adorner = new DragAdorner(this.FileListTitle_pnl, item.RenderSize, new VisualBrush(item))
                    {
                        Opacity = 0.65,
                        Tag = num
                    };
                    this.field.Add(adorner);
                    this.client.Add(adorner);
                    num += item.RenderSize.Height;
                }
            }
        }

        /// <summary>
        /// Detaches every adorner from the layer and empties the list, so the next drag starts with
        /// none. With no adorners it does nothing.
        /// </summary>
        private void ReadMapping()
        {
            if (this.client.IsNullOrEmpty<DragAdorner>() == false)
            {
                for (int i = 0; i < this.client.Count; i++)
                {
                    this.field.Remove(this.client[i]);
                    this.client[i] = null;
                }
                this.client.Clear();
            }
        }

        /// <summary>
        /// Inserts a new item from FlushSingleton in front of the selected one after calling
        /// ViewStrategy, then refreshes and calls RevertMapping. Nothing happens if the selection
        /// is not in FileList.
        /// </summary>
        private void GetMapping(object sender, RoutedEventArgs e)
        {
            VisitorWrapper visitorWrapper;
            if ((visitorWrapper = (this.FileList_view.SelectedItem as VisitorWrapper)) != null)
            {
                int num;
                if ((num = this.FileList.IndexOf(visitorWrapper)) != -1)
                {
                    this.ViewStrategy();
                    this.FileList.Insert(num, VisitorWrapper.FlushSingleton());
                    this.FileList_view.Items.Refresh();
                    this.RevertMapping();
                }
            }
        }

        private void InitMapping(object sender, RoutedEventArgs e)
        {
            this.VisitWrapper();
        }

        /// <summary>
        /// Query-continue handler: once LogoutMapping has set the flag, the drag is cancelled at
        /// the next query.
        /// </summary>
        private void InvokeMapping(object sender, QueryContinueDragEventArgs e)
        {
            if (this.system)
            {
                e.Action = DragAction.Cancel;
                e.Handled = true;
            }
        }

        private void LoginMapping(object sender, RoutedEventArgs e)
        {
            if (this.FileList_view.SelectedItem is VisitorWrapper)
            {
                this.ReflectStrategy((VisitorWrapper)this.FileList_view.SelectedItem);
            }
        }

        private void LogoutMapping(object sender, DragEventArgs e)
        {
            // Only a leave raised by the list itself, with the pointer outside its content bounds,
            // sets the cancel flag. Moving between rows doesn't.
            if ((e.OriginalSource == this.FileList_view) && (VisualTreeHelper.GetContentBounds(this.FileList_view).Contains(e.GetPosition(this.FileList_view)) == false))
            {
                this.system = true;
                e.Handled = true;
            }
            ListViewItem item;
            if ((item = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>()) != null)
            {
                VisitorWrapper visitorWrapper;
                if ((visitorWrapper = (item.Content as VisitorWrapper)) != null)
                {
                    List<VisitorWrapper> list = e.Data.GetData("dndFormat") as List<VisitorWrapper>;
                    // Restores the background saved by CreateMapping. A row with no saved Tag is
                    // left as it is.
                    if (list != null && list.Contains(visitorWrapper) == false && item.Tag != null)
                    {
                        item.Background = (item.Tag as Brush);
                    }
                }
            }
        }

        private void NewMapping(object sender, RoutedEventArgs e)
        {
            this.ConcatWrapper();
        }

        private void PublishMapping(object sender, RoutedEventArgs e)
        {
            this.AssetWrapper();
        }

        /// <summary>
        /// Sets the press state to m_Wrapper, the value CancelMapping leaves after a drag.
        /// </summary>
        private void PrintMapping(object sender, MouseEventArgs e)
        {
            this.m_Exception = AnnotationImporter.m_Wrapper;
        }

        /// <summary>
        /// Calls ExploreFile on the item's archive when it has one, otherwise on its own path.
        /// </summary>
        private void RateMapping(object sender, RoutedEventArgs e)
        {
            VisitorWrapper visitorWrapper;
            if ((visitorWrapper = (this.FileList_view.SelectedItem as VisitorWrapper)) != null)
            {
                if (visitorWrapper.Archive.IsNullOrEmpty() == false)
                {
                    Win32.ExploreFile(this.GetWindowHandle(), visitorWrapper.Archive);
                    return;
                }
                Win32.ExploreFile(this.GetWindowHandle(), visitorWrapper.ConcatReg());
            }
        }

        private void RegisterMapping(object sender, RoutedEventArgs e)
        {
            // Finds the smallest positive number not in MoveMapping's list, restarting the scan
            // after every hit. For [1, 3, 2]: 1 hits, then 2, then 3, so 4 is chosen. A null list
            // gives 1.
            int num = 1;
            List<int> list = this.MoveMapping();
            if (list != null)
            {
                int num2 = 0;
                while (num2 < list.Count)
                {
                    if (num == list[num2])
                    {
                        num++;
                        num2 = -1;
                    }
                    num2++;
                }
            }
            GridViewColumnHeader gridViewColumnHeader;
            // A column is created for that number, and its header's tag data carries the Mapping
            // that the Account dialog edits. On OK the mapping goes to ExcludeMapping and the rows
            // refresh. On cancel the same number is passed to DeleteMapping.
            if ((gridViewColumnHeader = (this.RestartMapping(null, num).Header as GridViewColumnHeader)) != null)
            {
                GridViewColumnTagData gridViewColumnTagData;
                if ((gridViewColumnTagData = (gridViewColumnHeader.Tag as GridViewColumnTagData)) != null)
                {
                    Mapping mapping;
                    if ((mapping = (gridViewColumnTagData.data as Mapping)) != null)
                    {
                        if (new Account(mapping)
                        {
                            Owner = this
                        }.ShowDialog().GetValueOrDefault())
                        {
                            this.ExcludeMapping(mapping);
                            this.FileList_view.Items.Refresh();
                            return;
                        }
                        this.DeleteMapping(num);
                    }
                }
            }
        }

        /// <summary>
        /// Same flow as RegisterMapping, using ListMapping, ReflectMapping, the ParserMethodClass
        /// dialog and ConnectMapping, with no refresh after OK.
        /// </summary>
        private void ResolveMapping(object sender, RoutedEventArgs e)
        {
            int num = 1;
            List<int> list = this.ListMapping();
            if (list != null)
            {
                int num2 = 0;
                while (num2 < list.Count)
                {
                    if (num == list[num2])
                    {
                        num++;
                        num2 = -1;
                    }
                    num2++;
                }
            }
            GridViewColumnHeader gridViewColumnHeader;
            if ((gridViewColumnHeader = (this.ReflectMapping(null, num).Header as GridViewColumnHeader)) != null)
            {
                GridViewColumnTagData gridViewColumnTagData;
                if ((gridViewColumnTagData = (gridViewColumnHeader.Tag as GridViewColumnTagData)) != null)
                {
                    Mapping mapping;
                    if ((mapping = (gridViewColumnTagData.data as Mapping)) != null)
                    {
                        if (new ParserMethodClass(mapping)
                        {
                            Owner = this
                        }.ShowDialog().GetValueOrDefault())
                        {
                            this.ExcludeMapping(mapping);
                            return;
                        }
                        this.ConnectMapping(num);
                    }
                }
            }
        }

        /// <summary>
        /// A click in the Name column opens the file; a click elsewhere on a row passes it to
        /// ReflectStrategy. The event is marked handled only in those cases, and any exception is
        /// swallowed.
        /// </summary>
        private void SearchMapping(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ListView listView;
                if ((listView = (sender as ListView)) != null)
                {
                    ListViewItem item;
                    if ((item = ((DependencyObject)e.OriginalSource).FindVisualAncestor<ListViewItem>()) != null)
                    {
                        VisitorWrapper visitorWrapper;
                        if ((visitorWrapper = (this.FileList_view.ItemContainerGenerator.ItemFromContainer(item) as VisitorWrapper)) != null)
                        {
                            if (GridViewHelper.IsColumnClickedByTagName(listView, "Name"))
                            {
                                this.PostMapping(visitorWrapper);
                            }
                            else
                            {
                                this.ReflectStrategy(visitorWrapper);
                            }
                            e.Handled = true;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        private void StopMapping(object sender, MouseEventArgs e)
        {
            // A drag starts only after a press on a row (state _Parser), with the left button
            // held, once the pointer has moved past the system's minimum drag distance on either
            // axis from the recorded press point.
            if (this.m_Exception == AnnotationImporter._Parser && e.LeftButton == MouseButtonState.Pressed && (Math.Abs(e.GetPosition(this.FileList_view).X - this._Role.X) > SystemParameters.MinimumHorizontalDragDistance || Math.Abs(e.GetPosition(this.FileList_view).Y - this._Role.Y) > SystemParameters.MinimumVerticalDragDistance))
            {
                this.CancelMapping<VisitorWrapper>(e);
            }
        }

        /// <summary>
        /// Drag-over: runs auto-scroll, then moves each adorner to the pointer. Each is shifted
        /// down by the first column header height, the title panel height and its own stacking
        /// offset. For example, header 25, panel 40, pointer Y 100 and offset 20 give Y 185.
        /// </summary>
        private void ViewMapping(object sender, DragEventArgs e)
        {
            this.SelectMapping(sender, e);
            double num = (((GridView)this.FileList_view.View).Columns[0].Header as GridViewColumnHeader).ActualHeight + this.FileListTitle_pnl.ActualHeight;
            Point position = e.GetPosition(this.FileList_view);
            foreach (DragAdorner adorner in this.client)
            {
                double num2 = position.Y + num;
                object tag = adorner.Tag;
                if (tag is double)
                {
                    double num3 = (double)tag;
                    num2 += num3;
                }
                adorner.SetOffsets(position.X, num2);
            }
        }

        /// <summary>
        /// Auto-scroll: within the header height from the top (30 when no header is found), the
        /// list scrolls up by m_Configuration. Within 30 pixels of the bottom, it scrolls down.
        /// Both happen after AssetImporter. Anywhere else, the counter resets to 0 and the step to
        /// 1.
        /// </summary>
        private void SelectMapping(object sender, DragEventArgs e)
        {
            ListView listView = sender as ListView;
            ScrollViewer scrollViewer = Func.FindVisualChild<ScrollViewer>(this.FileList_view);
            double y = e.GetPosition(listView).Y;
            double headerHeight = 30.0;
            GridView gridView;
            if ((gridView = (listView.View as GridView)) != null)
            {
                GridViewColumnHeader gridViewColumnHeader;
                if ((gridViewColumnHeader = (gridView.Columns[0].Header as GridViewColumnHeader)) != null)
                {
                    headerHeight = gridViewColumnHeader.ActualHeight;
                }
            }
            if (y <= headerHeight)
            {
                this.AssetImporter();
                scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - this.m_Configuration);
                return;
            }
            if (y > listView.ActualHeight - 30.0)
            {
                this.AssetImporter();
                scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset + this.m_Configuration);
                return;
            }
            this.@record = 0;
            this.m_Configuration = 1;
        }
    }
}
