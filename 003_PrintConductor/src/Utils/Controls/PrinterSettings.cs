/*
 * Setting items for an editor, each tied to a section and key in an INI file that it writes
 * through SaveToIni. Clone builds a new item of the same concrete type and calls Assign. Assign
 * copies the base fields first and then the fields of that type. The row height, background and
 * margin used for display come only from whether DisplayName equals "SeparatorItem".
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace Utils.Controls {
    public abstract class ItemBase : INotifyPropertyChanged {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName) {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        // Note: Do not notify because used to mask in Editor, so no need to.
        private string nGroupName;
        /// <summary>
        /// Falls back to Section while unset. Assign reads this getter, so a clone stores the
        /// fallback text as its own value and no longer follows later Section changes.
        /// </summary>
        public string GroupName {
            get { return nGroupName ?? Section; }
            set {
                if (nGroupName != value) {
                    nGroupName = value;
                }
            }
        }

        /// <summary>
        /// Items go to this section unless Section is set.
        /// </summary>
        private string nSection = "PrintConductorSettings";
        public string Section {
            get { return nSection; }
            set { nSection = value; }
        }

        private string nFormat;
        public string Format {
            get { return nFormat; }
            set { nFormat = value; }
        }

        private string nName;
        /// <summary>
        /// Copies the name into DisplayName only while DisplayName is still null. A later rename
        /// leaves it unchanged. In Assign, Name is set before DisplayName, so the source's
        /// DisplayName replaces this copy.
        /// </summary>
        public string Name {
            get { return nName; }
            set {
                if (nName != value) {
                    nName = value;

                    if (DisplayName == null) {
                        DisplayName = value;
                    }
                }
            }
        }

        private string nDisplayName;
        public string DisplayName {
            get { return nDisplayName; }
            set { nDisplayName = value; }
        }

        /// <summary>
        /// NaN leaves the row height to layout, and a separator row is 1 high. The empty setter
        /// discards any assigned value.
        /// </summary>
        public double RowHeight {
            // Note: Do not notify because constant, so no need to.
            get { return DisplayName == nameof(SeparatorItem) ? 1 : double.NaN; }
            set { }
        }

        public SolidColorBrush RowBackground {
            // Note: Do not notify because constant, so no need to.
            get { return DisplayName == nameof(SeparatorItem) ? new SolidColorBrush(Func.ToColor(0xFFF0F0F0u)) : null; }
            set { }
        }

        public Thickness RowMargin {
            // Note: Do not notify because constant, so no need to.
            get { return DisplayName == nameof(SeparatorItem) ? new Thickness(0, 0, -1, 0) : new Thickness(0, 0, 6, 0); }
            set { }
        }

        private bool nEnabled = true;
        public bool Enabled {
            get { return nEnabled; }
            set { nEnabled = value; }
        }

        public abstract void SaveToIni(IniFile ini);

        public abstract ItemBase Clone();

        /// <summary>
        /// Derived types call this first and then copy their own fields. GroupName is read through
        /// its fallback getter.
        /// </summary>
        protected virtual void Assign(ItemBase rhs) {
            GroupName = rhs.GroupName;
            Section = rhs.Section;
            Format = rhs.Format;
            Name = rhs.Name;
            DisplayName = rhs.DisplayName;
            Enabled = rhs.Enabled;
        }
    }

    public class TextItem : ItemBase {
        private string nText;
        public string Text {
            get { return nText; }
            set { nText = value; }
        }

        public override void SaveToIni(IniFile ini) {
            ini.SetString(Section, Name, Text, IniFile.NullInclusion.Exclude);
        }

        public override ItemBase Clone() {
            var item = new TextItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            // Here lhs is the source item. Type-specific fields are copied only when rhs has the
            // same type.
            if (rhs is TextItem lhs) {
                Text = lhs.Text;
            }
        }
    }

    public class ListTextItem : ItemBase {
        /// <summary>
        /// Runs parallel to ListValues: the display name at an index maps to the value stored at
        /// the same index.
        /// </summary>
        private List<object> nListNames = new List<object>();
        public List<object> ListNames {
            get { return nListNames; }
            set { nListNames = value; }
        }

        private List<string> nListValues = new List<string>();
        public List<string> ListValues {
            get { return nListValues; }
            set { nListValues = value; }
        }

        private string nSelectedText;
        public string SelectedText {
            get { return nSelectedText; }
            set {
                if (nSelectedText != value) {
                    // Only FontWeight is notified, because it depends on the selection and is the
                    // only value a view has to refresh.
                    nSelectedText = value;
                    OnPropertyChanged(nameof(FontWeight));
                }
            }
        }

        private string nDefaultText;
        public string DefaultText {
            get { return nDefaultText; }
            set { nDefaultText = value; }
        }

        /// <summary>
        /// Bold marks a selection that differs from the default. With DefaultText "A4" and
        /// SelectedText "Letter" it is Bold. With no default it is always Normal.
        /// </summary>
        public FontWeight FontWeight => DefaultText != null && SelectedText != DefaultText ? FontWeights.Bold : FontWeights.Normal;

        public override void SaveToIni(IniFile ini) {
            if (!StringExtensions.IsNullOrEmpty(SelectedText)) {
                // Looks up the selected name to find its value. When the selection is null, empty
                // or not among ListNames, nothing is written.
                var index = ListNames.IndexOf(SelectedText);

                if (index != -1) {
                    if (Format == "Int") {
                        // int.Parse throws FormatException if the mapped value is not integer
                        // text.
                        ini.SetInt(Section, Name, int.Parse(ListValues[index]), IniFile.NullInclusion.Exclude);
                    }
                    else {
                        ini.SetString(Section, Name, ListValues[index], IniFile.NullInclusion.Exclude);
                    }
                }
            }
        }

        public override ItemBase Clone() {
            var item = new ListTextItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            if (rhs is ListTextItem lhs) {
                // ToList gives the clone its own lists, so adding to or removing from them leaves
                // the source untouched. The elements themselves are shared.
                ListNames = lhs.ListNames.ToList();
                ListValues = lhs.ListValues.ToList();
                SelectedText = lhs.SelectedText;
                DefaultText = lhs.DefaultText;
            }
        }
    }

    public class ListTextMultiSelectItem : ItemBase {
        private Dictionary<string, object> nListText = new Dictionary<string, object>();
        public Dictionary<string, object> ListText {
            get { return nListText; }
            set { nListText = value; }
        }

        private Dictionary<string, object> nListSelectedText = new Dictionary<string, object>();
        public Dictionary<string, object> ListSelectedText {
            get { return nListSelectedText; }
            set { nListSelectedText = value; }
        }

        public override void SaveToIni(IniFile ini) {
            // Only the keys of the selected entries are written. The values in the dictionary are
            // not saved.
            ini.SetStringList(Section, Name, ListSelectedText.Keys.ToList());
        }

        public override ItemBase Clone() {
            var item = new ListTextMultiSelectItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            if (rhs is ListTextMultiSelectItem lhs) {
                ListText = new Dictionary<string, object>(lhs.ListText); // Create new dictionary so that don't pass dictionary by reference.
                ListSelectedText = new Dictionary<string, object>(lhs.ListSelectedText);
            }
        }
    }

    public class BoolItem : ItemBase {
        private bool nCond;
        public bool Cond {
            get { return nCond; }
            set { nCond = value; }
        }

        private string nText;
        public string Text {
            get { return nText; }
            set { nText = value; }
        }

        public override void SaveToIni(IniFile ini) {
            // Writes the flag alone. Text is not saved.
            ini.SetBool(Section, Name, Cond, IniFile.NullInclusion.Exclude);
        }

        public override ItemBase Clone() {
            var item = new BoolItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            if (rhs is BoolItem lhs) {
                Cond = lhs.Cond;
                Text = lhs.Text;
            }
        }
    }

    public class LongItem : ItemBase {
        private long nValue;
        public long Value {
            get { return nValue; }
            set { nValue = value; }
        }

        public override void SaveToIni(IniFile ini) {
            // Writes the number under Name in Section.
            ini.SetLong(Section, Name, Value, IniFile.NullInclusion.Exclude);
        }

        public override ItemBase Clone() {
            var item = new LongItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            if (rhs is LongItem lhs) {
                Value = lhs.Value;
            }
        }
    }

    public class FolderEditItem : ItemBase {
        private string nValue;
        public string Value {
            get { return nValue; }
            set { nValue = value; }
        }

        /// <summary>
        /// Used neither by SaveToIni nor anywhere else in this class, and Assign copies the
        /// delegate reference to the clone.
        /// </summary>
        private Func<string, string> nExpandPathMacros;
        public Func<string, string> ExpandPathMacros {
            get { return nExpandPathMacros; }
            set { nExpandPathMacros = value; }
        }

        public override void SaveToIni(IniFile ini) {
            // Writes Value as it stands, without passing it through ExpandPathMacros.
            ini.SetString(Section, Name, Value, IniFile.NullInclusion.Exclude);
        }

        public override ItemBase Clone() {
            var item = new FolderEditItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs) {
            base.Assign(rhs);

            if (rhs is FolderEditItem lhs) {
                Value = lhs.Value;
                ExpandPathMacros = lhs.ExpandPathMacros;
            }
        }
    }
}
