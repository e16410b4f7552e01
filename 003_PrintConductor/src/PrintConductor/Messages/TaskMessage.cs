/*
 * Manages the columns of the window's file-list GridView: records the built-in columns, builds a
 * default column configuration, reads the current layout back into settings, and rebuilds the grid
 * from a saved configuration, including generated custom text and custom info columns.
 * VerifyThread fills the `authentication` lookup (column plus its initial width, keyed by header
 * Uid) and the default list in m_Facade. InitThread and the visibility toggles rely on that lookup
 * to restore built-in columns, so VerifyThread has to run first. Each header is expected to be a
 * GridViewColumnHeader whose Tag is a GridViewColumnTagData, and most methods cast to those types
 * without checking. Visibility properties add or remove a column's cached instance and raise
 * change notifications so bindings refresh.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows.Threading;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;

namespace PrintConductor.Messages
{
    public partial class TaskMessage : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector
    {
        #region Members declaration

        internal WPFConsole _Singleton;
        internal Window _List;
        private Point _Schema;
        private List<DragAdorner> _Setter;
        private AdornerLayer collection;
        private bool strategy;
        private List<IssuerContainerMessage> m_Observer;
        private int _Connection;
        private DateTime worker;
        private string specification;
        internal PrinterLoadBalancing m_Tokenizer;
        internal Tp_Sublist interpreter;
        private bool _Registry;
        internal ErrorComparator m_Object;
        private ErrorComparator dic;
        internal StrategyComparator config;
        /// <summary>
        /// Holds the default column list (_SerializerComparator) that VerifyThread fills and
        /// PatchThread applies, and the m_ProducerComparator list that decides whether loading a
        /// custom configuration is enabled.
        /// </summary>
        internal HelperComparator m_Facade;
        private DispatcherTimer m_Listener;
        private int m_Request;
        private volatile StructModelVisitor @event;
        private string page;
        internal int m_Struct;
        internal TagContainer mapping;
        internal bool policy;
        internal bool resolver;
        internal bool _Getter;
        private bool m_Expression;
        private volatile bool m_Adapter;
        private volatile bool _Server;
        private AccountContainer _Proccesor;
        private AccountContainer m_Parameter;
        private bool attr;
        private List<StatisticPrnItem> m_Callback;
        private List<StatisticPrnItem> m_Item;
        private SinglePrintJob pool;
        private bool token;

        #endregion Members declaration

        #region LoadCustomerConfiguration

        /// <summary>
        /// Turns a column's ActualWidth into an int by truncation, using position_cfg when the
        /// width is NaN, infinite or negative. For example, 120.7 gives 120, and NaN gives the
        /// default 100.
        /// </summary>
        private int ChangeThread(GridViewColumn ident, int position_cfg = 100)
        {
            double custom_width = ident.ActualWidth;
            if (double.IsNaN(custom_width) ||
            double.IsInfinity(custom_width) ||
            custom_width < 0)
            {
                return position_cfg;
            }
            return (int)custom_width;
        }

        /// <summary>
        /// Runs its body only while the lookup is empty, so a second call leaves both the lookup
        /// and the default list untouched.
        /// </summary>
        internal void VerifyThread()
        {
            if (authentication.IsEmpty() == false) { return; }

            var gv = FileList_view.View as GridView;

            foreach (var gvCol in gv.Columns)
            {
                // Caches each column with its current Width so ReflectThread can restore the same
                // instance at the same width. Because the indexer overwrites, a duplicated Uid
                // keeps only the last column.
                authentication[((GridViewColumnTagData)((GridViewColumnHeader)gvCol.Header).Tag).Uid] = new Tuple<GridViewColumn, double>(gvCol, gvCol.Width);
            }
            // A fresh list replaces any previous defaults, so the default configuration always
            // mirrors the grid as it is at this moment.
            m_Facade._SerializerComparator = new List<Common.FileListColumn>();
            // make default configuration
            foreach (var gvCol in gv.Columns)
            {
                var info = (GridViewColumnTagData)((GridViewColumnHeader)gvCol.Header).Tag;

                // Pages, Attachments, MailDeliveryTime and any CustomText, PagesCollage or
                // PrinterProfile columns stay out of the defaults, so they start hidden when the
                // defaults are applied.
                if (info.Uid == "Pages" ||
                    info.Uid == "Attachments" ||
                    info.Uid == "MailDeliveryTime" ||
                    info.Uid.StartsWith("CustomText") ||
                    info.Uid.StartsWith("PagesCollage") ||
                    info.Uid.StartsWith("PrinterProfile"))
                {
                    continue;
                }

                // _Algo is true only for an Ascending direction. Both null and Descending store
                // false.
                m_Facade._SerializerComparator.Add(new PrintConductor.Common.FileListColumn
                {
                    _Comparator = true,
                    m_Watcher = (string)info.Uid,
                    _Exception = ChangeThread(gvCol, 100),
                    _Algo = info.Direction?.Equals(ListSortDirection.Ascending) == true,
                    utils = info.sortIndex
                });
            }
        }

        /// <summary>
        /// Builds a settings snapshot of the grid in its current display order. It sets Regular as
        /// the column type and overrides it from the settings object that custom columns carry in
        /// their tag.
        /// </summary>
        internal List<PrintConductor.Common.FileListColumn> UpdateThread()
        {
            var gv = FileList_view.View as GridView;

            var newSettings = new List<PrintConductor.Common.FileListColumn>();
            foreach (GridViewColumn gvCol in gv.Columns)
            {
                var gvHeader = (GridViewColumnHeader)gvCol.Header;
                // Skips columns whose tag is not a GridViewColumnTagData. The header cast on the
                // line above still throws if a header is not a GridViewColumnHeader.
                if (!(gvHeader.Tag is GridViewColumnTagData))
                {
                    continue;
                }
                var info = (GridViewColumnTagData)gvHeader.Tag;

                var newCol = new PrintConductor.Common.FileListColumn
                {
                    _Container = PrintConductor.Common.FileListColumn.Type.Regular,
                    _Comparator = true,
                    m_Watcher = (string)info.Uid,
                    _Exception = ChangeThread(gvCol, 100),
                    _Algo = info.Direction?.Equals(ListSortDirection.Ascending) == true,
                    utils = info.sortIndex
                };
                // Custom columns created by CancelThread or PostThread carry their FileListColumn
                // in the tag. Copying its type, caption and issuer means a saved custom column
                // comes back as the same kind with the same caption.
                if (info.data is PrintConductor.Common.FileListColumn thread)
                {
                    newCol._Container = thread._Container;
                    newCol.@base = thread.@base;
                    newCol.issuer = thread.issuer;
                }
                newSettings.Add(newCol);
            }
            return newSettings;
        }

        /// <summary>
        /// Applies a saved column configuration. It falls back to the defaults, skips the rebuild
        /// when nothing changed, or clears the grid and re-adds the columns in the saved order. The
        /// sort state is restored afterwards on the dispatcher.
        /// </summary>
        private void InitThread(in List<PrintConductor.Common.FileListColumn> columns)
        {
            var op = new ProductWatcher
            {
                _WriterWatcher = this
            };
            // A null or empty configuration is replaced by the defaults through PatchThread, which
            // calls back into this method with m_Facade._SerializerComparator.
            if (columns.IsNullOrEmpty())
            {
                PatchThread();
                return;
            }

            // Counts occurrences, not distinct names. A list holding only "#" and "Name" scores 2
            // and falls back to the defaults, while a list repeating "Name" three times would
            // pass.
            var basicCPColumnCounter = 0;
            foreach (var c in columns)
            {
                var mark = c.m_Watcher;
                if (mark == "#" || mark == "Status" || mark == "Name")
                {
                    ++basicCPColumnCounter;
                }
            }
            if (basicCPColumnCounter < 3)
            {
                PatchThread();
                return;
            }

            var orgSettings = UpdateThread();
            // When the grid already has the same number of columns and ConcatThread reports each
            // pair equal position by position, the method returns without touching the grid.
            if (orgSettings.Count == columns.Count)
            {
                var actionReq = 0;
                var unchanged = true;
                foreach (var c in orgSettings)
                {
                    if (c.ConcatThread(columns[actionReq++]))
                    {
                        continue;
                    }
                    unchanged = false;
                    break;
                }
                if (unchanged)
                {
                    return;
                }
            }

            // From here the grid is emptied and rebuilt. Uids that match neither the lookup nor a
            // parsable CustomText(n) or CustomInfo(n) are silently dropped.
            SearchThread();

            var gv = FileList_view.View as GridView;
            op.taskWatcher = new List<Tuple<GridViewColumnHeader, bool>>();
            foreach (var c in columns)
            {
                GridViewColumn gridC = null;
                if (authentication.ContainsKey(c.m_Watcher))
                {
                    gridC = authentication[c.m_Watcher].Item1;
                    // If assigning the saved width throws, the column falls back to 100 so that
                    // one bad value does not stop the rebuild.
                    try
                    {
                        gridC.Width = c._Exception;
                    }
                    catch
                    {
                        gridC.Width = 100.0;
                    }

                    // The cached instance is re-added, so its header and tag objects are the same
                    // ones used before the clear.
                    gv.Columns.Add(gridC);
                }
                else if (c.m_Watcher.StartsWith("CustomText("))
                {
                    // Custom text (Name)
                    var partsizeRef = c.m_Watcher.TrimStart("CustomText(", true).TrimEnd(")", true);
                    if (int.TryParse(partsizeRef, out var pos))
                    {
                        gridC = CancelThread(c, pos);
                    }
                }
                else if (c.m_Watcher.StartsWith("CustomInfo(") &&
                         int.TryParse(c.m_Watcher.TrimStart("CustomInfo(", true).TrimEnd(")", true), out var parsedMax))
                {
                    gridC = PostThread(c, parsedMax);
                }

                // Runs only for a column that was actually added and carries a tag. Direction is
                // cleared here and set again later by op.ManageList for the columns that take part
                // in sorting.
                if (gridC?.Header is GridViewColumnHeader {Tag: GridViewColumnTagData tag} gvh)
                {
                    tag.sortIndex = c.utils;
                    tag.Direction = null;
                    // Only columns with a positive sort index are queued for sorting, and each is
                    // paired with its saved ascending flag.
                    if (c.utils > 0)
                    {
                        op.taskWatcher.Add(new Tuple<GridViewColumnHeader, bool>(gvh, c._Algo));
                    }
                }
            }

            if (!op.taskWatcher.IsNullOrEmpty())
            {
                // The queued headers are ordered with the shared comparer before being applied.
                // ManageList is posted at ContextIdle priority, so it runs after pending
                // higher-priority dispatcher work such as layout of the newly added columns.
                op.taskWatcher.Sort(AlgoContainerMessage._CreatorWatcher.UpdateList);

                Dispatcher.BeginInvoke(new Action(op.ManageList), DispatcherPriority.ContextIdle);
            }
        }

        /// <summary>
        /// Walks the saved filter list and the grid columns side by side by position. The first
        /// entry with a positive sort index applies RateComparator to the column at that position,
        /// and the walk then stops. For example, indexes [0, 0, 2] select the third column. The
        /// loop also ends when the grid has fewer columns than the list has entries.
        /// </summary>
        private void CalculateThread()
        {
            var gv = FileList_view.View as GridView;

            var actualColumnIndex = 0;
            foreach (var currentFC in _Dispatcher.m_RoleComparator.filterComparator)
            {
                if (actualColumnIndex >= gv.Columns.Count)
                {
                    break;
                }

                var col = gv.Columns[actualColumnIndex++];
                if (currentFC.utils <= 0) { continue; }

                RateComparator((GridViewColumnHeader)col.Header, currentFC._Algo, true);
                break;
            }
        }

        /// <summary>
        /// Creates a custom text column for slot cfg_size and appends it at the right end of the
        /// grid. A null ident is replaced by default settings: Uid "CustomText(n)", caption "Custom
        /// text n", width 100, ascending, not sorted.
        /// </summary>
        private GridViewColumn CancelThread(PrintConductor.Common.FileListColumn ident, int cfg_size)
        {
            if (ident is null)
            {
                ident = new PrintConductor.Common.FileListColumn
                {
                    _Container = PrintConductor.Common.FileListColumn.Type.CustomText,
                    m_Watcher = string.Format("CustomText({0})", cfg_size),
                    @base = string.Format("Custom text {0}", cfg_size),
                    _Comparator = true,
                    _Exception = 100,
                    _Algo = true,
                    utils = 0
                };
            }

            var gv = FileList_view.View as GridView;

            var sp = new FrameworkElementFactory(typeof(StackPanel));
            sp.SetValue(StackPanel.OrientationProperty, Orientation.Vertical);

            var tb = new FrameworkElementFactory(typeof(TextBlock));
            // The TextBlock binds to the ancestor ListViewItem itself, so the TestsMessage
            // converter receives that item, with the slot number passed as its parameter.
            tb.SetBinding(TextBlock.TextProperty, new Binding
            {
                Converter = new TestsMessage(),
                ConverterParameter = cfg_size,
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor) { AncestorType = typeof(ListViewItem) }
            });
            sp.AppendChild(tb);

            var gridC = new GridViewColumn
            {
                Width = ident._Exception,
                Header = new GridViewColumnHeader
                {
                    Content = ident.@base,
                    Tag = new GridViewColumnTagData
                    {
                        Uid = ident.m_Watcher,
                        data = ident
                    }
                },
                CellTemplate = new DataTemplate
                {
                    DataType = typeof(TextBlock),
                    VisualTree = sp
                }
            };
            gv.Columns.Add(gridC);

            return gridC;
        }

        /// <summary>
        /// Same construction as CancelThread, but for a custom info column. The defaults differ: a
        /// Uid of "CustomInfo(n)", a width of 80, an issuer of "{printed}", and ProcMessage as the
        /// cell converter.
        /// </summary>
        private GridViewColumn PostThread(PrintConductor.Common.FileListColumn spec, int max_reg)
        {
            if (spec is null)
            {
                spec = new PrintConductor.Common.FileListColumn
                {
                    _Container = PrintConductor.Common.FileListColumn.Type.CustomInfo,
                    m_Watcher = string.Format("CustomInfo({0})", max_reg),
                    @base = string.Format("Custom info {0}", max_reg),
                    issuer = "{printed}",
                    _Comparator = true,
                    _Exception = 80,
                    _Algo = true,
                    utils = 0
                };
            }

            var gv = FileList_view.View as GridView;

            var sp = new FrameworkElementFactory(typeof(StackPanel));
            sp.SetValue(StackPanel.OrientationProperty, Orientation.Vertical);

            var tb = new FrameworkElementFactory(typeof(TextBlock));
            tb.SetBinding(TextBlock.TextProperty, new Binding
            {
                Converter = new ProcMessage(),
                ConverterParameter = max_reg,
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor) { AncestorType = typeof(ListViewItem) }
            });
            sp.AppendChild(tb);

            var gridC = new GridViewColumn
            {
                Width = spec._Exception,
                Header = new GridViewColumnHeader
                {
                    Content = spec.@base,
                    Tag = new GridViewColumnTagData
                    {
                        Uid = spec.m_Watcher,
                        data = spec
                    }
                },
                CellTemplate = new DataTemplate
                {
                    DataType = typeof(TextBlock),
                    VisualTree = sp
                }
            };
            gv.Columns.Add(gridC);

            return gridC;
        }

        /// <summary>
        /// Renames the first column whose tag settings share config's Uid. It updates both the
        /// stored caption and the visible header so the next UpdateThread snapshot saves the new
        /// name. Columns without settings in their tag are skipped, and if nothing matches the
        /// method does nothing.
        /// </summary>
        private void SortThread(PrintConductor.Common.FileListColumn config)
        {
            var col = (FileList_view.View as GridView).Columns;
            foreach (var c in col)
            {
                if (!(c.Header is GridViewColumnHeader headerC) ||
                    !(headerC.Tag is GridViewColumnTagData gridC) ||
                    !(gridC.data is PrintConductor.Common.FileListColumn setting) ||
                    setting.m_Watcher != config.m_Watcher)
                {
                    continue;
                }

                setting.@base = config.@base;
                headerC.Content = config.@base;
                break;
            }
        }

        /// <summary>
        /// Applies the default configuration and then notifies bindings for each visibility
        /// property. The columns that the defaults exclude are forced hidden. A false assignment
        /// only removes a column that is currently shown, and ReflectThread raises its own
        /// notification when it does.
        /// </summary>
        private void PatchThread()
        {
            InitThread(in m_Facade._SerializerComparator);

            OnPropertyChanged("IsDateColumnVisible");
            OnPropertyChanged("IsTypeColumnVisible");
            OnPropertyChanged("IsSizeColumnVisible");
            OnPropertyChanged("IsPathColumnVisible");

            IsMailDeliveryTimeVisible = false;
            OnPropertyChanged("IsMailDeliveryTimeVisible");

            IsPagesColumnVisible = false;
            IsAttachmentsColumnVisible = false;
            OnPropertyChanged("IsPagesColumnVisible");
            OnPropertyChanged("IsCopiesColumnVisible");
            OnPropertyChanged("IsPageRangeColumnVisible");
            OnPropertyChanged("IsPaperSourceColumnVisible");
            OnPropertyChanged("IsPaperSizeColumnVisible");
            OnPropertyChanged("IsScaleModeColumnVisible");
            OnPropertyChanged("IsDuplexColumnVisible");
            OnPropertyChanged("IsOrientationColumnVisible");
            OnPropertyChanged("IsColorColumnVisible");
            IsPagesCollageColumnVisible = false;
            IsPrinterProfileColumnVisible = false;
            IsCustomTextColumnVisible = false;
            OnPropertyChanged("IsCustomTextColumnVisible");
        }

        /// <summary>
        /// Calls SetupComparator before removing every column. If the view is not a GridView,
        /// neither step runs.
        /// </summary>
        private void SearchThread()
        {
            var gv = FileList_view.View as GridView;
            if (!(gv is null))
            {
                SetupComparator();
                gv.Columns.Clear();
            }
        }

        /// <summary>
        /// Removes the first column whose Uid is "CustomText(n)". If no column matches, the grid is
        /// left unchanged.
        /// </summary>
        private void DefineThread(int mean_item)
        {
            var gv = FileList_view.View as GridView;
            if (!(gv is null))
            {
                var namedReg = $@"CustomText({mean_item})";
                GridViewColumn namedInfo = null;
                foreach (var c in gv.Columns)
                {
                    var gvh = (GridViewColumnHeader)c.Header;
                    if (((GridViewColumnTagData)gvh.Tag).Uid != namedReg)
                    {
                        continue;
                    }

                    namedInfo = c;
                    break;
                }
                if (!(namedInfo is null))
                {
                    gv.Columns.Remove(namedInfo);
                }
            }
        }

        /// <summary>
        /// Acts only on custom info settings. It parses the slot number from the Uid, so
        /// "CustomInfo(2)" removes the column CustomInfo(2). Any other type, or a Uid that does not
        /// parse, is ignored.
        /// </summary>
        private void CloneThread(PrintConductor.Common.FileListColumn last)
        {
            if (last._Container != PrintConductor.Common.FileListColumn.Type.CustomInfo)
            {
                return;
            }
            var leftIndex = last.m_Watcher.TrimStart("CustomInfo(", true).TrimEnd(")", true);
            if (!int.TryParse(leftIndex, out int removeREFERENCEAt))
            {
                return;
            }
            FindThread(removeREFERENCEAt);
        }

        private void FindThread(int removeREFERENCEAt)
        {
            var gv = FileList_view.View as GridView;
            if (!(gv is null))
            {
                var parcel = $@"CustomInfo({removeREFERENCEAt})";
                GridViewColumn named = null;
                foreach (var c in gv.Columns)
                {
                    var gvh = (GridViewColumnHeader)c.Header;
                    if (((GridViewColumnTagData)gvh.Tag).Uid != parcel)
                    {
                        continue;
                    }

                    named = c;
                    break;
                }
                if (!(named is null))
                {
                    gv.Columns.Remove(named);
                }
            }
        }

        /// <summary>
        /// Reports whether any grid column satisfies op.RunList for the given reference. It returns
        /// false when there is no view or the view is not a GridView, and it serves as the getter
        /// of every visibility property.
        /// </summary>
        private bool SelectThread(string reference)
        {
            var op = new PropertyContainerMessage
            {
                _ExpressionWatcher = reference
            };

            if (FileList_view.View is null)
            {
                return false;
            }

            var gv = FileList_view.View as GridView;
            if (gv is null)
            {
                return false;
            }

            return gv.Columns.Any(op.RunList);
        }

        /// <summary>
        /// Toggles a built-in column. A visible column is removed, and a hidden one is re-added
        /// from the lookup at the width recorded by VerifyThread. Uids missing from the lookup are
        /// ignored, and no notification is raised for them.
        /// </summary>
        private void ReflectThread(string i)
        {
            var op = new UtilsContainerMessage
            {
                adapterWatcher = i
            };
            if (!authentication.ContainsKey(op.adapterWatcher))
            {
                return;
            }

            var gv = FileList_view.View as GridView;
            if (SelectThread(op.adapterWatcher))
            {
                var cbnm = gv.Columns.First(op.ViewList);
                gv.Columns.Remove(cbnm);
            }
            else
            {
                // A restored column is appended at the right end of the grid, whatever its earlier
                // position was.
                authentication[op.adapterWatcher].Item1.Width = authentication[op.adapterWatcher].Item2;
                gv.Columns.Add(authentication[op.adapterWatcher].Item1);
            }

            // The property name is built from the Uid, so "Date" raises IsDateColumnVisible.
            OnPropertyChanged(string.Format(@"Is{0}ColumnVisible", op.adapterWatcher));
        }

        /// <summary>
        /// Each visibility property follows the same pattern. The getter asks SelectThread, and the
        /// setter toggles only when the requested value differs, so assigning the current value
        /// does nothing.
        /// </summary>
        public bool IsDateColumnVisible
        {
            get => SelectThread("Date");
            set
            {
                if (value != SelectThread("Date"))
                {
                    ReflectThread("Date");
                }
            }
        }
        public bool IsTypeColumnVisible
        {
            get => SelectThread("Type");
            set
            {
                if (value != SelectThread("Type"))
                {
                    ReflectThread("Type");
                }
            }
        }
        public bool IsSizeColumnVisible
        {
            get => SelectThread("Size");
            set
            {
                if (value != SelectThread("Size"))
                {
                    ReflectThread("Size");
                }
            }
        }
        public bool IsPathColumnVisible
        {
            get => SelectThread("Path");
            set
            {
                if (value != SelectThread("Path"))
                {
                    ReflectThread("Path");
                }
            }
        }
        public bool IsPagesColumnVisible
        {
            get => SelectThread("Pages");
            set
            {
                if (value != SelectThread("Pages"))
                {
                    ReflectThread("Pages");
                }
            }
        }
        public bool IsAttachmentsColumnVisible
        {
            get => SelectThread("Attachments");
            set
            {
                if (value != SelectThread("Attachments"))
                {
                    ReflectThread("Attachments");
                }
            }
        }
        public bool IsMailDeliveryTimeVisible
        {
            get => SelectThread("MailDeliveryTime");
            set
            {
                if (value != SelectThread("MailDeliveryTime"))
                {
                    ReflectThread("MailDeliveryTime");
                }
            }
        }

        public bool IsCopiesColumnVisible
        {
            get => SelectThread("Copies");
            set
            {
                if (value != SelectThread("Copies"))
                {
                    ReflectThread("Copies");
                }
            }
        }

        public bool IsPageRangeColumnVisible
        {
            get => SelectThread("PageRange");
            set
            {
                if (value != SelectThread("PageRange"))
                {
                    ReflectThread("PageRange");
                }
            }
        }

        public bool IsPaperSourceColumnVisible
        {
            get => SelectThread("PaperSource");
            set
            {
                if (value != SelectThread("PaperSource"))
                {
                    ReflectThread("PaperSource");
                }
            }
        }

        public bool IsPaperSizeColumnVisible
        {
            get => SelectThread("PaperSize");
            set
            {
                if (value != SelectThread("PaperSize"))
                {
                    ReflectThread("PaperSize");
                }
            }
        }

        public bool IsScaleModeColumnVisible
        {
            get => SelectThread("ScaleMode");
            set
            {
                if (value != SelectThread("ScaleMode"))
                {
                    ReflectThread("ScaleMode");
                }
            }
        }

        public bool IsDuplexColumnVisible
        {
            get => SelectThread("Duplex");
            set
            {
                if (value != SelectThread("Duplex"))
                {
                    ReflectThread("Duplex");
                }
            }
        }

        public bool IsOrientationColumnVisible
        {
            get => SelectThread("Orientation");
            set
            {
                if (value != SelectThread("Orientation"))
                {
                    ReflectThread("Orientation");
                }
            }
        }

        public bool IsColorColumnVisible
        {
            get => SelectThread("Color");
            set
            {
                if (value != SelectThread("Color"))
                {
                    ReflectThread("Color");
                }
            }
        }

        public bool IsPagesCollageColumnVisible
        {
            get => SelectThread("PagesCollage");
            set
            {
                if (value != SelectThread("PagesCollage"))
                {
                    ReflectThread("PagesCollage");
                }
            }
        }

        public bool IsPrinterProfileColumnVisible
        {
            get => SelectThread("PrinterProfile");
            set
            {
                if (value != SelectThread("PrinterProfile"))
                {
                    ReflectThread("PrinterProfile");
                }
            }
        }

        /// <summary>
        /// ReflectThread acts here only if the lookup holds the exact key "CustomText". Generated
        /// columns are keyed "CustomText(n)" and are removed through DefineThread instead.
        /// </summary>
        public bool IsCustomTextColumnVisible
        {
            get => SelectThread("CustomText");
            set
            {
                if (value != SelectThread("CustomText"))
                {
                    ReflectThread("CustomText");
                }
            }
        }

        /// <summary>
        /// True only when m_Facade exists and its m_ProducerComparator list has at least one entry.
        /// </summary>
        public bool IsLoadCustomColumnConfigurationEnabled => !(m_Facade is null) && !m_Facade.m_ProducerComparator.IsNullOrEmpty();

        #endregion LoadCustomerConfiguration
    }
}
