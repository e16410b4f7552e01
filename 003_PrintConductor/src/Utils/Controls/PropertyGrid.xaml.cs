/*
 * Shows INI settings as an editable, filterable WPF DataGrid and writes the edits back to an
 * IniFile. FromIni turns each section/name entry into a typed ItemBase through LoadIniFile, while
 * FromList takes ready-made items. Both wrap the list in a ListCollectionView, group it by Section
 * when more than one section is present, and filter it with NameFilter. SearchText and NameFilter
 * share SearchText_, and the ToIni/ToList methods read items back from the view's source list.
 * MakeTitleTextConverter builds a title by applying a bound function to a bound IniFile.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Utils.Localization;


namespace Utils.Controls
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// PropertyGrid.xaml の相互作用ロジック
    /// </summary>
    public partial class PropertyGrid : UserControl
    {
        bool Localize_ = true;

        /// <summary>
        /// Read once in the constructor to set T.Enabled while the XAML loads.
        /// </summary>
        public bool Localize
        {
            get { return Localize_; }
            set { Localize_ = value; }
        }


        public bool ShowSearchPanel
        {
            // Reports whether the search row currently has a height greater than zero.
            get { return SearchPanel_row.Height.Value > 0; }

            set
            {
                if (value)
                {
                    // While the 44-pixel search row is shown, the grid's top border is dropped;
                    // hiding the row restores it.
                    SearchPanel_row.Height = new GridLength(44);
                    DataGrid.BorderThickness = new Thickness(1, 0, 1, 1);
                }
                else
                {
                    SearchPanel_row.Height = new GridLength(0);
                    DataGrid.BorderThickness = new Thickness(1, 1, 1, 1);
                }
            }
        }

        /// <summary>
        /// FromIni and FromList never assign an empty list, so this is true only before any load
        /// has succeeded.
        /// </summary>
        public bool IsEmpty { get { return DataGrid.ItemsSource == null; } }

        public PropertyGrid()
        {
            // T.Enabled is set to Localize only while InitializeComponent runs, then put back to
            // its previous value.
            bool wasEnabled = T.Enabled;

            T.Enabled = Localize;

            InitializeComponent();

            T.Enabled = wasEnabled;
        }

        string SearchText_ = "";

        /// <summary>
        /// Writes each item into the caller's IniFile, and does nothing unless the grid source is a
        /// ListCollectionView over a List&lt;ItemBase&gt;.
        /// </summary>
        public void ToIni(IniFile ini)
        {
            if (DataGrid.ItemsSource is System.Windows.Data.ListCollectionView)
            {
                var view = DataGrid.ItemsSource as System.Windows.Data.ListCollectionView;

                if (view.SourceCollection is List<ItemBase>)
                {
                    var list = view.SourceCollection as List<ItemBase>;

                    list.ForEach(i => i.SaveToIni(ini));
                }
            }
        }

        /// <summary>
        /// Like the overload above, but creates the IniFile itself and returns null when the source
        /// is not a List&lt;ItemBase&gt; view.
        /// </summary>
        public IniFile ToIni()
        {
            if (DataGrid.ItemsSource is System.Windows.Data.ListCollectionView)
            {
                var view = DataGrid.ItemsSource as System.Windows.Data.ListCollectionView;

                if (view.SourceCollection is List<ItemBase>)
                {
                    var list = view.SourceCollection as List<ItemBase>;

                    var ini = new IniFile();
                    list.ForEach(i => i.SaveToIni(ini));

                    return ini;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns a new list of x.Clone() results rather than the grid's own list, or null when
        /// there is no List&lt;ItemBase&gt; source.
        /// </summary>
        public object ToList()
        {
            if (DataGrid.ItemsSource is System.Windows.Data.ListCollectionView)
            {
                var view = DataGrid.ItemsSource as System.Windows.Data.ListCollectionView;

                if (view.SourceCollection is List<ItemBase>)
                {
                    var list = view.SourceCollection as List<ItemBase>;

                    var ret = new List<ItemBase>();
                    list.ForEach(x => ret.Add(x.Clone()));

                    return ret;
                }
            }

            return null;
        }

        public IniFile ToIni(List<ItemBase> lst)
        {
            // An empty or missing list gives null, not an empty IniFile.
            if (lst.IsNullOrEmpty())
                return null;

            var ret = new IniFile();
            lst.ForEach(i => i.SaveToIni(ret));

            return ret;
        }

        // obj중에서 ini를 맞춰서 설정
        public bool FromIni(IniFile rhs)
        {
            List<ItemBase> lst;
            if (!LoadIniFile(rhs, out lst))
                return false;

            // The old source is detached before the new view is built and attached.
            DataGrid.ItemsSource = null;
            var view = new System.Windows.Data.ListCollectionView(lst);

            // Grouping by Section is added only when the file has more than one section.
            if (rhs.GetSectionCount() > 1)
                view.GroupDescriptions.Add(new System.Windows.Data.PropertyGroupDescription("Section"));

            DataGrid.ItemsSource = view;
            // The filter is set after the view is attached, so rows are shown through NameFilter
            // using the current SearchText_.
            view.Filter = NameFilter;

            return true;
        }

        public bool FromListObj(object obj)
        {
            var lst = obj as List<ItemBase>;
            if (lst != null)
            {
                return FromList(lst);
            }

            return false;
        }

        public bool FromList(List<ItemBase> lst)
        {
            if (lst.IsNullOrEmpty())
                return false;

            DataGrid.ItemsSource = null;
            var view = new System.Windows.Data.ListCollectionView(lst);

            // Grouping is added at the first item whose Section differs from the first item's. For
            // example, sections "A", "A", "B" add the group at the third item.
            var section0 = lst[0].Section;
            foreach (var i in lst) {
                if (i.Section != section0) {
                    view.GroupDescriptions.Add(new System.Windows.Data.PropertyGroupDescription("Section"));
                    break;
                }
            }

            DataGrid.ItemsSource = view;
            view.Filter = NameFilter;

            return true;
        }

        /// <summary>
        /// An item passes if its GroupName or DisplayName contains the search text, ignoring case;
        /// a null name counts as no match. Because every string contains "", an empty search text
        /// passes any item that has a non-null name. Objects that are not ItemBase are hidden.
        /// </summary>
        public bool NameFilter(object o)
        {
            var item = o as ItemBase;
            if (item != null)
            {
                return item.GroupName?.Contains(SearchText_, StringComparison.InvariantCultureIgnoreCase) == true ||
                        item.DisplayName?.Contains(SearchText_, StringComparison.InvariantCultureIgnoreCase) == true;
            }
            return false;
        }

        public string SearchText
        {
            get { return SearchText_; }
            set
            {
                if (SearchText_ != value)
                {
                    SearchText_ = value;


                    var view = DataGrid.ItemsSource as System.Windows.Data.ListCollectionView;
                    if (view != null)
                    {
                        // Clearing and then reassigning the filter makes the view re-run
                        // NameFilter over every item with the new text.
                        view.Filter = null;
                        view.Filter = NameFilter;
                    }
                }
            }
        }

        /// <summary>
        /// Returns false with lst null for a null or empty IniFile. It returns false with an empty
        /// list when no entry produced an item.
        /// </summary>
        public bool LoadIniFile(IniFile rhs, out List<ItemBase> lst)
        {
            lst = null;

            if (rhs == null || rhs.IsEmpty())
                return false;

            var sections = rhs.EnumSections();
            if (sections == null)
                return false;

            lst = new List<ItemBase>();

            foreach (var section in sections)
            {
                var names = rhs.EnumNames(section);
                if (names == null) continue;

                // Names are sorted ascending within each section, and sections keep the order
                // EnumSections gives.
                names = names.OrderBy(x => x).ToList();

                foreach (var name in names)
                {
                    var val = rhs.GetValue(section, name);
                    var e = rhs.GetEntry(section, name);

                    // Entries whose value or entry object is null are skipped entirely.
                    if (val != null && e != null)
                    {
                        // The case is chosen from the value's lowercased runtime type name. For
                        // example, an Int32 value gives "int32" and becomes a LongItem.
                        switch (val.GetType().Name.ToLowerInvariant())
                        {
                            case "string":
                                // Each typed item is made only when the entry holds exactly one
                                // value. Otherwise the switch breaks and the entry becomes a
                                // NonEditableItem.
                                if (e.values.Count == 1)
                                {
                                    var tv = val as string;
                                    lst.Add(new TextItem() { Section = section, Name = name, Text = tv });
                                    continue;
                                }
                                break;
                            case "boolean":
                                if (e.values.Count == 1)
                                {
                                    var bv = (bool)val;
                                    lst.Add(new BoolItem() { Section = section, Name = name, Cond = bv });
                                    continue;
                                }
                                break;
                            case "longlong":
                            case "long":
                            case "integer":
                            case "int":
                            case "short":
                            case "long64":
                            case "int32":
                            case "int64":
                                if (e.values.Count == 1)
                                {
                                    var lv = System.Convert.ToInt64(val);
                                    lst.Add(new LongItem() { Section = section, Name = name, Value = lv });
                                    continue;
                                }
                                break;
                            case "float":
                            case "decimal":
                            case "double":
                                if (e.values.Count == 1)
                                {
                                    var dv = System.Convert.ToDecimal(val);
                                    lst.Add(new DecimalItem() { Section = section, Name = name, Value = dv });
                                    continue;
                                }
                                break;
                        }

                        // Reached by unmatched type names and multi-value entries, and skipped by
                        // the continue statements in the typed cases.
                        lst.Add(new NonEditableItem() { Section = section, Name = name, Entry = e });
                    }
                }
            }

            return !lst.IsEmpty();
        }
    }



    // 이름 받아오는 변환기
    public class MakeTitleTextConverter : IMultiValueConverter
    {
        /// <summary>
        /// Calls values[0] with values[1] only when exactly two values arrive and they are a
        /// Func&lt;IniFile, string&gt; and an IniFile. Any other input returns T._("All").
        /// </summary>
        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (values.Length == 2 
                && values[0] is Func<IniFile, string> 
                && values[1] is IniFile)
            {
                return ((Func<IniFile, string>)values[0])((IniFile)values[1]);
            }

            return T._("All");
        }

        public object[] ConvertBack(object value,
                                Type[] targetTypes,
                                object parameter,
                                System.Globalization.CultureInfo culture)
        {
            // The binding works one way only, from source to title.
            throw new System.NotImplementedException();
        }

    }
}
