/*
 * Runs the main window's file list. It handles context-menu commands on the selected row, and
 * mouse input that drags selected rows to reorder them. It accepts files, folders or mail
 * attachments dropped from outside, and it removes or resets entries in bulk. The shared state is
 * the `files` collection behind FileList, and most paths that edit it then call
 * FileList.Items.Refresh and NotifyAllPropertiesChanged so the view and bound properties catch up.
 * A drag starts in PreviewMouseLeftButtonDown, which records the press. PreviewMouseMove then
 * calls StartDragSelected, which runs a blocking DoDragDrop, and FileList_Drop applies the move.
 * The file also rotates a promoted item, loads settings and decides whether a version check is
 * due.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using Microsoft.Win32;
using Utils;

namespace PrintConductor
{
    /// <summary>
    /// Логика взаимодействия для MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FlagSelected_Click(object sender, RoutedEventArgs e)
        {
            FileEntry entry;
            // SelectedItem is the first selected row when several are selected, so only that entry
            // gets its separate settings opened. With no selection nothing happens.
            if ((entry = FileList.SelectedItem as FileEntry) != null)
            {
                ItemSeparateSettingsClicked(entry);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ProcessSelected_Click(object sender, RoutedEventArgs e)
        {
            LaunchTasks(true);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OpenSelected_Click(object sender, RoutedEventArgs e)
        {
            FileEntry entry;
            if ((entry = FileList.SelectedItem as FileEntry) != null)
            {
                OpenFileEntry(entry);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveSelected_Click(object sender, RoutedEventArgs e)
        {
            RemoveSelectedEntries();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveEmpty_Click(object sender, RoutedEventArgs e)
        {
            RemoveEmptyEntries();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ClearAll_Click(object sender, RoutedEventArgs e)
        {
            ClearAllEntries();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InsertPause_Click(object sender, RoutedEventArgs e)
        {
            FileEntry entry;
            if ((entry = FileList.SelectedItem as FileEntry) != null)
            {
                // The index is taken before ApplySortList runs and then used for the insert, so
                // the pause row goes in at the position the selected entry held when looked up.
                // The count changes, so the view and all properties are refreshed.
                int index = files.IndexOf(entry);
                if (index != -1)
                {
                    ApplySortList();
                    files.Insert(index, FileEntry.GetPause());
                    FileList.Items.Refresh();
                    NotifyAllPropertiesChanged();
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ShowInExplorer_Click(object sender, RoutedEventArgs e)
        {
            if (FileList.SelectedItem is FileEntry)
            {
                // Entries that came from an archive point Explorer at the archive file instead of
                // at Fullpath. The path is quoted so spaces survive inside the /select argument.
                if ((FileList.SelectedItem as FileEntry).Archive.IsNullOrEmpty())
                {
                    Process.Start("explorer.exe", "/select, \"" + (FileList.SelectedItem as FileEntry).Fullpath + "\"");
                    return;
                }
                Process.Start("explorer.exe", "/select, \"" + (FileList.SelectedItem as FileEntry).Archive + "\"");
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Any exception from the lookup or from opening the entry is swallowed, so a
            // double-click cannot take down the window.
            try
            {
                // The click usually lands on a text block or border inside the row, so the visual
                // tree is climbed to the row container. Clicks on empty space find none and do
                // nothing.
                ListViewItem listViewItem = MainWindow.FindAncestor<ListViewItem>((DependencyObject)e.OriginalSource);
                if (listViewItem != null)
                {
                    ListView listView;
                    if ((listView = sender as ListView) != null)
                    {
                        FileEntry fileEntry;
                        if ((fileEntry = FileList.ItemContainerGenerator.ItemFromContainer(listViewItem) as FileEntry) != null)
                        {
                            // A double-click in the column tagged FlagColumn opens the entry's
                            // separate settings, and anywhere else in the row opens the file.
                            // Marking the event handled stops further processing of the
                            // double-click.
                            if (Func.IsListViewColumnClickedByTagName(listView, "FlagColumn"))
                            {
                                ItemSeparateSettingsClicked(fileEntry);
                            }
                            else
                            {
                                OpenFileEntry(fileEntry);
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

        private void FileList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only CanUpdateSelectedItems is re-announced, so bindings re-query it whenever the
            // selection changes.
            OnPropertyChanged("CanUpdateSelectedItems");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Each press starts in Extended mode, so ordinary clicks and Shift/Ctrl clicks behave
            // as usual.
            if (FileList.SelectionMode != SelectionMode.Extended)
            {
                FileList.SelectionMode = SelectionMode.Extended;
            }
            ListViewItem listViewItem = MainWindow.FindAncestor<ListViewItem>((DependencyObject)e.OriginalSource);
            if (listViewItem != null)
            {
                dragState = MainWindow.DragState.Pressed;
                dragStartPoint = e.GetPosition(null);
                // Pressing an already selected row while several are selected switches to
                // Multiple. Extended mode would otherwise collapse the selection to the clicked
                // row before the group could be dragged.
                if (listViewItem.IsSelected && FileList.SelectedItems.Count > 1)
                {
                    FileList.SelectionMode = SelectionMode.Multiple;
                    return;
                }
            }
            else
            {
                // A press outside any row clears the selection.
                FileList.UnselectAll();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_CancelDragPending(object sender, MouseEventArgs e)
        {
            // Returns the state to None, so a later mouse move without a fresh press on a row
            // cannot start a drag.
            dragState = MainWindow.DragState.None;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            // Only moves that follow a press on a row are considered.
            if (dragState != MainWindow.DragState.Pressed)
            {
                return;
            }
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point point = e.GetPosition(null);
                // The drag starts once either axis passes the system minimum. For example, if both
                // minimums were 4, moving from (100,50) to (103,56) starts it on the vertical
                // axis.
                if (Math.Abs(point.X - dragStartPoint.X) > SystemParameters.MinimumHorizontalDragDistance || Math.Abs(point.Y - dragStartPoint.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    this.StartDragSelected<FileEntry>(e);
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void StartDragSelected<T>(MouseEventArgs e)
        {
            ListViewItem listViewItem = MainWindow.FindAncestor<ListViewItem>((DependencyObject)e.OriginalSource);
            if (listViewItem == null)
            {
                return;
            }
            // The row under the cursor is forced into the selection so it is always carried. The
            // list is ordered by displayed index so the dragged rows keep their relative order.
            listViewItem.IsSelected = true;
            List<FileEntry> list = (from FileEntry x in FileList.SelectedItems
                                    orderby FileList.Items.IndexOf(x)
                                    select x).ToList();
            // When IsThisColumnHeader(null) holds, no drag happens. Instead the view's sort is
            // applied to files and the same entries are reselected.
            if (IsThisColumnHeader(null))
            {
                ApplySortList();
                FileList.SelectedItems.Clear();
                foreach (FileEntry item in list)
                {
                    FileList.SelectedItems.Add(item);
                }
                return;
            }
            CreateDragAdorners(list);
            // These handlers are attached only for this drag. DoDragDrop blocks until the drop or
            // cancel, so the detach and cleanup below run once the drag is over. The custom format
            // name is what FileList_Drop and FileList_DragEnter look for.
            FileList.PreviewDragOver += new DragEventHandler(FileList_PreviewDragOver);
            FileList.DragLeave += new DragEventHandler(FileList_DragLeave);
            FileList.DragEnter += new DragEventHandler(FileList_DragEnter);
            FileList.QueryContinueDrag += new QueryContinueDragEventHandler(FileList_QueryContinueDrag);
            dragLeftList = false;
            DataObject data = new DataObject("outersource.fileentry.list", list);
            System.Windows.DragDrop.DoDragDrop(FileList, data, DragDropEffects.Move);
            // Removing through fresh delegate instances works because delegate equality compares
            // the target and the method.
            FileList.PreviewDragOver -= new DragEventHandler(FileList_PreviewDragOver);
            FileList.DragLeave -= new DragEventHandler(FileList_DragLeave);
            FileList.DragEnter -= new DragEventHandler(FileList_DragEnter);
            FileList.QueryContinueDrag -= new QueryContinueDragEventHandler(FileList_QueryContinueDrag);
            // Adorners are taken off the layer and the list is emptied, so the next drag starts
            // with none.
            for (int i = 0; i < dragAdorners.Count; i++)
            {
                adornerLayer.Remove(dragAdorners[i]);
                dragAdorners[i] = null;
            }
            dragAdorners.Clear();
            dragState = MainWindow.DragState.None;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_Drop(object sender, DragEventArgs e)
        {
            List<FileEntry> movedEntries;
            ListViewItem listViewItem;
            // A mail-client drag supplies names under FileGroupDescriptorW and matching streams
            // under FileContents, paired by index. Each stream is written to its own file in the
            // expanded attachments folder.
            if (e.Data.GetDataPresent("FileGroupDescriptorW"))
            {
                try
                {
                    OutlookDataObject outlookDataObject = new OutlookDataObject(e.Data);
                    string[] attachmentNames = (string[])outlookDataObject.GetData("FileGroupDescriptorW");
                    MemoryStream[] attachmentContents = (MemoryStream[])outlookDataObject.GetData("FileContents");
                    string attachmentsDir = Macro(attachmentsFolder);
                    // If the attachments folder cannot be created, the drop is ignored.
                    if (!Func.CreateFolder(attachmentsDir))
                    {
                        return;
                    }
                    List<FileEntry_Exchange> attachments = new List<FileEntry_Exchange>();
                    for (int i = 0; i < attachmentNames.Length; i++)
                    {
                        string filename = GetAttachmentFileName(attachmentNames[i]);
                        // Rejected names are skipped, but the index i still pairs every remaining
                        // name with its own stream.
                        if (filename == null)
                        {
                            continue;
                        }
                        MemoryStream memoryStream = attachmentContents[i];
                        // MakeFilenameUnique keeps File.Create from overwriting an earlier
                        // attachment with the same name.
                        string attachmentPath = Func.MakeFilenameUnique(LongPath.Combine(attachmentsDir, filename));
                        FileStream fileStream = File.Create(attachmentPath);
                        memoryStream.WriteTo(fileStream);
                        fileStream.Close();
                        // Marking the entry as temporary for this session lets
                        // DeleteTemporaryFiles remove the written copy later.
                        FileEntry_Exchange item = new FileEntry_Exchange
                        {
                            path = attachmentPath,
                            isTemporaryInCurrentSession = true
                        };
                        attachments.Add(item);
                    }
                    if (attachments.IsEmpty<FileEntry_Exchange>())
                    {
                        return;
                    }
                    // Auto leaves it to LoadFilesOrFolders to decide how each path is treated. The
                    // list is shown and logged only when at least one entry was added.
                    int addedAttachments = this.LoadFilesOrFolders<FileEntry_Exchange>(MainWindow.FilesOrFoldersToLoad.Auto, attachments, null, 0);
                    if (addedAttachments > 0)
                    {
                        ShowFileList();
                        log.Log(string.Format("Added {0} drag-added attachments", addedAttachments));
                    }
                }
                catch
                {
                }
                return;
            }
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] droppedPaths = (string[])e.Data.GetData(DataFormats.FileDrop);
                List<string> paths = new List<string>();
                foreach (string droppedPath in droppedPaths)
                {
                    // Shell drops can carry short 8.3 names, so each path is expanded to its long
                    // form first.
                    paths.Add(Win32.GetLongPathName(droppedPath));
                }
                if (paths.IsEmpty<string>())
                {
                    return;
                }
                log.Details("添加文件中");
                // parentDirLength is the length of the first path's directory, so for
                // C:\Docs\a.pdf it is 7, the length of C:\Docs. It stays 0 if the lookup throws.
                int parentDirLength = 0;
                try
                {
                    parentDirLength = LongPath.GetDirectoryName(paths[0]).Length;
                }
                catch
                {
                }
                int addedPaths = this.LoadFilesOrFolders<string>(MainWindow.FilesOrFoldersToLoad.Auto, paths, null, parentDirLength);
                if (addedPaths > 0)
                {
                    ShowFileList();
                    log.Log(string.Format("Added {0} drag-added files and folder", addedPaths));
                }
                return;
            }
            else
            {
                // Anything other than files, attachments or the list's own drag format is ignored.
                if (!e.Data.GetDataPresent("outersource.fileentry.list"))
                {
                    return;
                }
                movedEntries = (e.Data.GetData("outersource.fileentry.list") as List<FileEntry>);
                listViewItem = MainWindow.FindAncestor<ListViewItem>((DependencyObject)e.OriginalSource);
                // The target index is looked up again for each entry from the row under the drop
                // point. Dropping on empty space appends the entries to the end in drag order, so
                // [A,B] moved from [A,B,C] gives [C,A,B].
                foreach (FileEntry movedEntry in movedEntries)
                {
                    if (listViewItem != null)
                    {
                        object targetItem = FileList.ItemContainerGenerator.ItemFromContainer(listViewItem);
                        int targetIndex = FileList.Items.IndexOf(targetItem);
                        if (targetIndex >= 0)
                        {
                            files.Remove(movedEntry);
                            files.Insert(targetIndex, movedEntry);
                        }
                    }
                    else
                    {
                        files.Remove(movedEntry);
                        files.Add(movedEntry);
                    }
                }
                // The moved entries are reselected so they stay highlighted at their new place.
                FileList.SelectedItems.Clear();
                foreach (FileEntry movedEntry in movedEntries)
                {
                    FileList.SelectedItems.Add(movedEntry);
                }
                FileList.Items.Refresh();
                return;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string GetAttachmentFileName(string name)
        {
            if (name == null)
            {
                return null;
            }
            // Keeps only the text after the last backslash, slash or colon, then trims it, so "
            // C:\mail\report.pdf " becomes report.pdf.
            name = name.Substring(name.LastIndexOfAny(new char[] { '\\', '/', ':' }) + 1).Trim();
            // A name that is empty or made only of dots, such as "..", gives null so the caller
            // skips it.
            if (name.Trim('.').Length == 0)
            {
                return null;
            }
            return name;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_DragEnter(object sender, DragEventArgs e)
        {
            // During an internal drag, any data without the list's own format is refused. The drop
            // is also refused when the sender equals e.Source.
            if (!e.Data.GetDataPresent("outersource.fileentry.list") || sender == e.Source)
            {
                e.Effects = DragDropEffects.None;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CreateDragAdorners(List<FileEntry> entries)
        {
            // The adorner layer and the list are created on first use and reused by later drags.
            if (adornerLayer == null)
            {
                adornerLayer = AdornerLayer.GetAdornerLayer(FileList);
            }
            if (dragAdorners == null)
            {
                dragAdorners = new List<DragAdorner>();
            }
            foreach (FileEntry item in entries)
            {
                ListViewItem listViewItem;
                // Only rows with a realized container get an adorner, because ContainerFromItem
                // returns null for rows that have no generated container.
                if ((listViewItem = FileList.ItemContainerGenerator.ContainerFromItem(item) as ListViewItem) != null)
                {
                    // Each adorner paints a live VisualBrush of its row at 65% opacity, so it
                    // follows the pointer as a faded copy.
                    DragAdorner adorner = new DragAdorner(listViewItem, listViewItem.RenderSize, new VisualBrush(listViewItem))
                    {
                        Opacity = 0.65
                    };
                    adornerLayer.Add(adorner);
                    dragAdorners.Add(adorner);
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_QueryContinueDrag(object sender, QueryContinueDragEventArgs e)
        {
            // Once the pointer has left the list, the next query cancels the drag, so rows cannot
            // be dropped outside.
            if (dragLeftList)
            {
                e.Action = DragAction.Cancel;
                e.Handled = true;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_DragLeave(object sender, DragEventArgs e)
        {
            // DragLeave also fires when the pointer crosses between child elements. It counts as
            // leaving only when the list itself raised it and the point is outside the list's
            // content bounds.
            if (e.OriginalSource == FileList)
            {
                Point point = e.GetPosition(FileList);
                if (!VisualTreeHelper.GetContentBounds(FileList).Contains(point))
                {
                    dragLeftList = true;
                    e.Handled = true;
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FileList_PreviewDragOver(object sender, DragEventArgs e)
        {
            // Every adorner gets the same position, so they stack under the pointer. For example,
            // with a press at Y 200, the pointer now at Y 260 and a row 20 high, the top is 60 +
            // 26 = 86.
            foreach (DragAdorner adorner in dragAdorners)
            {
                adorner.SetLeft(e.GetPosition(FileList).X);
                adorner.SetTop(e.GetPosition(this).Y - dragStartPoint.Y + adorner.AdornedElement.RenderSize.Height * 1.3);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static T FindAncestor<T>(DependencyObject current) where T : DependencyObject
        {
            do
            {
                // The starting element itself is returned when it is already a T.
                if (current is T)
                {
                    return (T)((object)current);
                }
                // Climbs one visual parent at a time and returns null when the root is passed
                // without a match.
                current = VisualTreeHelper.GetParent(current);
            }
            while (current != null);
            return default(T);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void LoadFeaturedProducts()
        {
            // Items marked Hidden are skipped. featuredProducts stays null when none remain, which
            // collapses the panel.
            foreach (MainWindow.FeaturedProduct item in new MainWindow.FeaturedProduct[]
            {
                new MainWindow.FeaturedProduct("LightPDF for Adobe", "LightPDF", "https://www.lightpdf.com/adobe-pdf")
                {
                    Text = Utils.Localization.T._("LightPDF - Powerful PDF Editor", ""),
                    Description = "LightPDF is an online PDF editor that lets you view, convert, and change any PDF you Find. Utilizes a streamlined user interface and remarkable toolset that will let you change, sign, annotate, and even translate the PDF into more than 100 different languages. With LightPDF, converting, merging, splitting, cropping, and compressing PDFs has never been easier. The PDF Editing Software also lets you convert a PDF file into another file type without any supporting software."
                },
                new MainWindow.FeaturedProduct("Aspose.Email for Python via .NET", "Aspose", "https://products.aspose.com/email/python-net/")
                {
                    Text = Utils.Localization.T._("Aspose - Best Email SDK for Conver among Email formats such as EML , MSG , MIME , OLE, MHTML , MBOX, PST or Email", ""),
                    Description = "Aspose.Email API is an email format manipulation API that allows you to easily work with various email formats such as EML , MSG , MIME , OLE, MHTML , MBOX, PST or Email API. With Aspose.Email API you can edit mime messages with rich text or HTML message body formatting, enter complex headers, add rich content to mime messages, manage attachments, manage special messages such as signed and encrypted messages whenever necessary and much more. With this powerful Email API you can view, edit, create, reformat and conduct a myriad of other email-related recipes with ease."
                },
                new MainWindow.FeaturedProduct("Unlimited contacts, mass newsletters, quality support", "SnapEmail", "http://www.snapemail.info/bulk-email-newsletter-service")
                {
                    Text = Utils.Localization.T._("SnapEmail Bulk Newsletter | 底价群发", ""),
                    Description = "SnapEmail newsletter service builds, manages and analyzes high quality bulk email program. We offer full featured bulk email campaigns including a powerful email template builder, dynamic content, pre-testing, schedule settings (new) and campaign dashboard plus professional tech support. Sign up for our 15-day FREE trial and send your first bulk email campaign today. We are here to help you succeed."
                }
            })
            {
                if (!item.Hidden)
                {
                    if (featuredProducts == null)
                    {
                        featuredProducts = new List<MainWindow.FeaturedProduct>();
                    }
                    featuredProducts.Add(item);
                }
            }
            if (featuredProducts == null)
            {
                FeaturedProductPanel.Visibility = Visibility.Collapsed;
                return;
            }
            try
            {
                string keyName = Registry.CurrentUser + "\\Software\\PrintConductor";
                // The stored index is read from the current user's key, and a missing value yields
                // 0. If the key does not exist yet, GetValue returns null, the cast throws, and
                // the catch leaves the field unchanged.
                this.featuredProductIndex = (int)Registry.GetValue(keyName, "JgzLIS", 0);
            }
            catch
            {
            }
            // An index past the end wraps to the first item, for example a stored 3 with three
            // items becomes 0.
            if (this.featuredProductIndex > featuredProducts.Count - 1)
            {
                this.featuredProductIndex = 0;
            }
            try
            {
                string keyName = Registry.CurrentUser + "\\Software\\PrintConductor";
                // Storing index + 1 makes the next start show the following item. After showing
                // item 0 it writes 1.
                Registry.SetValue(keyName, "JgzLIS", this.featuredProductIndex + 1);
            }
            catch
            {
            }
            // The logo is looked up in the panel's resources by the item's LogoKey.
            this.FeaturedProductLogo_img.Content = (FeaturedProductPanel.Resources[featuredProducts[this.featuredProductIndex].LogoKey] as Viewbox);
            this.FeaturedProduct_txt.Text = featuredProducts[this.featuredProductIndex].Text;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FeaturedProduct_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // This guard covers clicks when no item was loaded. The link is passed through
            // app.GetFeaturedProductLink before it is opened.
            if (featuredProducts != null && featuredProductIndex < featuredProducts.Count)
            {
                Process.Start(app.GetFeaturedProductLink(featuredProducts[featuredProductIndex].Link));
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CloseFeaturedProduct_Click(object sender, RoutedEventArgs e)
        {
            // Collapsing only hides the panel for this session. The stored rotation index is not
            // touched.
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void NotifyAllPropertiesChanged()
        {
            // An empty property name tells INotifyPropertyChanged listeners that every property
            // may have changed.
            OnPropertyChanged("");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveSelectedEntries()
        {
            // The selection is copied first, because removals change SelectedItems. DataContext is
            // detached while entries are removed and then restored before the refresh.
            List<FileEntry> selectedEntries = FileList.SelectedItems.Cast<FileEntry>().ToList();
            FileList.DataContext = null;
            selectedEntries.ForEach(new Action<FileEntry>(this.RemoveFileEntry));
            FileList.DataContext = files;
            FileList.Items.Refresh();
            this.NotifyAllPropertiesChanged();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveEmptyEntries()
        {
            List<FileEntry> list = new List<FileEntry>();
            // An entry counts as empty when PageNum_count is zero or less. When deleteRemovedFiles
            // is set, its file on disk is deleted as well.
            list.AddRange(from x in files
                          where x.PageNum_count <= 0
                          select x);
            if (!list.IsEmpty<FileEntry>())
            {
                foreach (FileEntry item in list)
                {
                    if (deleteRemovedFiles)
                    {
                        Func.DeleteFile(item.Fullpath);
                    }
                    files.Remove(item);
                }
                // If no entry with pages remains, whatever is left is cleared too and the global
                // status returns to Idle.
                if (!files.Any((FileEntry x) => (x.PageNum_count > 0)))
                {
                    files.Clear();
                    PcStatus = MainWindow.GlobalStatus.Idle;
                }
                FileList.Items.Refresh();
                this.NotifyAllPropertiesChanged();
            }
        }

        /// <summary>
        /// "Remove printed", the end of a run and the start-up take the printed rows off the list.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemovePrintedItemsFromLst()
        {
            // ToList takes a snapshot first, so RemoveFileEntry can edit files while the printed
            // entries are walked.
            files.Where(x => x.status.IsPrinted(x.ItemType)).ToList().ForEach(RemoveFileEntry);
            FileList.Items.Refresh();
            this.NotifyAllPropertiesChanged();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemovePrinted_Click(object sender, RoutedEventArgs e)
        {
            RemovePrintedItemsFromLst();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void DeleteTemporaryFiles()
        {
            // Only files flagged as temporary for this session, such as written attachments, are
            // deleted from disk. The list itself is left as it is.
            foreach (FileEntry item in files)
            {
                if (item.isTemporaryInCurrentSession)
                {
                    Func.DeleteFile(item.Fullpath);
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void ResetFileStatuses()
        {
            foreach (FileEntry item in files)
            {
                // Every entry returns to Waiting. A paused run becomes Idle, other global states
                // are kept, and the recorded printed files and results are dropped.
                item.status = FileEntry.Status.Waiting;
            }
            FileList.Items.Refresh();
            this.NotifyAllPropertiesChanged();
            if (PcStatus == MainWindow.GlobalStatus.Paused)
            {
                PcStatus = MainWindow.GlobalStatus.Idle;
            }
            printedFiles = null;
            printResults = null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool HasCompletedEntries()
        {
            // Stops at the first Completed entry. CountCompletedEntries below walks the whole list
            // instead.
            foreach (FileEntry item in files)
            {
                if (item.status == FileEntry.Status.Completed)
                {
                    return true;
                }
            }
            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int CountCompletedEntries()
        {
            int count = 0;
            foreach (FileEntry item in files)
            {
                if (item.status == FileEntry.Status.Completed)
                {
                    count++;
                }
            }
            return count;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ClearAllEntries()
        {
            // Clearing happens only after Yes. Unlike the other removals, it deletes nothing on
            // disk and refreshes nothing here.
            if (StyledMessageBox.Result.Yes == StyledMessageBox.Show(Utils.Localization.T._("Are you sure you want to clear ALL ?", ""), Utils.Localization.T._("Delete All", ""), StyledMessageBox.ButtonKind.YesNo, MessageBoxImage.Question))
            {
                files.Clear();
                PcStatus = MainWindow.GlobalStatus.Idle;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void LoadSettings()
        {
            // When loading fails, Save writes the current values so a settings store exists next
            // time. The UI language then falls back to en.
            if (!settings.Load())
            {
                settings.Save();
            }
            Utils.Localization.WPFLocalization.SetLanguage(app.language, "en");
            printProcessor.takeLogFromPlugin = true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void LoadSettings(string iniFile)
        {
            // Same as the overload above, but loading reads the given ini file. Save is still
            // called with no argument.
            if (!this.settings.Load(iniFile))
            {
                this.settings.Save();
            }
            Utils.Localization.WPFLocalization.SetLanguage(this.app.language, "en");
            this.printProcessor.takeLogFromPlugin = true;
        }

        private DateTime CheckNewVerDate
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return checkNewVerDate;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                checkNewVerDate = value;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetUserAgent()
        {
            return app.installHelper.GetTextFileLogPath();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ShouldCheckForNewVersion()
        {
            // No check is done when version checks are turned off.
            if (!checkForNewVersions)
            {
                return false;
            }
            DateTime lastCheck;
            DateTime now = DateTime.Now;
            try
            {
                // An unreadable setting falls back to MinValue, which makes a check due.
                lastCheck = Properties.Settings.Default.CheckNewVerDate;
            }
            catch
            {
                lastCheck = DateTime.MinValue;
            }
            // A check is skipped only when the last one is known, in the past and under 7 days
            // old. A check 3 days ago gives false, 8 days ago gives true, and a date in the future
            // gives true.
            if (lastCheck != DateTime.MinValue && lastCheck < now && (now - lastCheck).TotalDays < 7.0)
            {
                return false;
            }
            return true;
        }
    }
}
