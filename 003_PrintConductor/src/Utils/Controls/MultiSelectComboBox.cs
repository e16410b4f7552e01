using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Utils.Controls
{
    /// <summary>
    /// Combo box with a check box per entry. ItemsSource is a Dictionary&lt;string, object&gt; of
    /// caption and value; SelectedItems holds the checked entries, and the box shows their
    /// captions.
    /// </summary>
    public class MultiSelectComboBox : ComboBox
    {
        public static readonly DependencyProperty SelectedItemsProperty = DependencyProperty.Register("SelectedItems", typeof(Dictionary<string, object>), typeof(MultiSelectComboBox),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((MultiSelectComboBox)d).UpdateText()));

        public Dictionary<string, object> SelectedItems
        {
            get { return (Dictionary<string, object>)GetValue(SelectedItemsProperty); }
            set { SetValue(SelectedItemsProperty, value); }
        }

        public MultiSelectComboBox()
        {
            IsEditable = true;
            IsReadOnly = true;
            var check = new FrameworkElementFactory(typeof(CheckBox));
            check.SetBinding(ContentControl.ContentProperty, new Binding("Key"));
            check.AddHandler(FrameworkElement.LoadedEvent, new RoutedEventHandler(OnItemLoaded));
            check.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(OnItemChecked));
            check.AddHandler(ToggleButton.UncheckedEvent, new RoutedEventHandler(OnItemChecked));
            ItemTemplate = new DataTemplate { VisualTree = check };
        }

        private void OnItemLoaded(object sender, RoutedEventArgs e)
        {
            var cb = (CheckBox)sender;
            var item = (KeyValuePair<string, object>)cb.DataContext;
            cb.IsChecked = SelectedItems != null && SelectedItems.ContainsKey(item.Key);
        }

        private void OnItemChecked(object sender, RoutedEventArgs e)
        {
            var cb = (CheckBox)sender;
            if (!(cb.DataContext is KeyValuePair<string, object> item))
                return;
            if (SelectedItems == null)
                SelectedItems = new Dictionary<string, object>();
            if (cb.IsChecked == true)
                SelectedItems[item.Key] = item.Value;
            else
                SelectedItems.Remove(item.Key);
            UpdateText();
        }

        /// <summary>
        /// A click on a row outside its check box selects nothing; the box keeps the captions.
        /// </summary>
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            if (SelectedIndex != -1)
                SelectedIndex = -1;
            UpdateText();
        }

        private void UpdateText()
        {
            Text = SelectedItems == null ? "" : string.Join(", ", SelectedItems.Keys.ToArray());
        }
    }
}
