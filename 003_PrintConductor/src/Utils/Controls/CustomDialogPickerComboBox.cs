using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace Utils.Controls
{
    /// <summary>
    /// A box that shows the Title of its Dialog and opens the Dialog in a drop-down with OK and
    /// Cancel. OK keeps the edits and raises ValueChanged; Cancel (or closing the drop-down any
    /// other way) has the Dialog restore the data it had on opening.
    /// </summary>
    [ContentProperty("Dialog")]
    public class CustomDialogPickerComboBox : UserControl
    {
        public static readonly DependencyProperty DialogProperty = DependencyProperty.Register("Dialog", typeof(CustomDialogPickerBase), typeof(CustomDialogPickerComboBox),
            new PropertyMetadata(null, (d, e) => ((CustomDialogPickerComboBox)d).OnDialogChanged()));

        public CustomDialogPickerBase Dialog
        {
            get { return (CustomDialogPickerBase)GetValue(DialogProperty); }
            set { SetValue(DialogProperty, value); }
        }

        public event RoutedEventHandler ValueChanged;

        private readonly ToggleButton box = new ToggleButton { HorizontalContentAlignment = HorizontalAlignment.Left, Padding = new Thickness(4, 1, 4, 1) };
        private readonly TextBlock title = new TextBlock { TextTrimming = TextTrimming.CharacterEllipsis };
        private readonly Popup popup = new Popup { StaysOpen = false, Placement = PlacementMode.Bottom };
        private readonly ContentControl host = new ContentControl { Margin = new Thickness(4) };
        private string customTitle;
        private bool accepted;

        public CustomDialogPickerComboBox()
        {
            box.Content = title;
            popup.PlacementTarget = box;
            popup.SetBinding(Popup.IsOpenProperty, new System.Windows.Data.Binding("IsChecked") { Source = box, Mode = System.Windows.Data.BindingMode.TwoWay });

            var ok = new Button { Content = "OK", MinWidth = 60, IsDefault = true };
            var cancel = new Button { Content = "Cancel", MinWidth = 60, Margin = new Thickness(4, 0, 0, 0) };
            ok.Click += (s, e) => { accepted = true; box.IsChecked = false; };
            cancel.Click += (s, e) => box.IsChecked = false;
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(4) };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            var panel = new DockPanel();
            DockPanel.SetDock(buttons, Dock.Bottom);
            panel.Children.Add(buttons);
            panel.Children.Add(host);
            popup.Child = new Border { Child = panel, Background = SystemColors.WindowBrush, BorderBrush = SystemColors.ControlDarkBrush, BorderThickness = new Thickness(1) };

            popup.Opened += (s, e) =>
            {
                accepted = false;
                Dialog?.UpdateData(CustomDialogPickerBase.ActualData.Initialized);
                Dialog?.UpdateData(CustomDialogPickerBase.ActualData.SaveControlData);
            };
            popup.Closed += (s, e) =>
            {
                if (accepted)
                {
                    customTitle = null;
                    RefreshGUI();
                    ValueChanged?.Invoke(this, new RoutedEventArgs());
                }
                else
                {
                    Dialog?.UpdateData(CustomDialogPickerBase.ActualData.Canceled);
                    Dialog?.UpdateData(CustomDialogPickerBase.ActualData.RestoreControlData);
                }
            };

            var grid = new Grid();
            grid.Children.Add(box);
            grid.Children.Add(popup);
            Content = grid;
        }

        private void OnDialogChanged()
        {
            host.Content = Dialog;
            RefreshGUI();
        }

        /// <summary>
        /// Shows the Dialog's current Title (or the custom title) in the box.
        /// </summary>
        public void RefreshGUI()
        {
            title.Text = customTitle ?? Dialog?.Title ?? "";
            title.FontWeight = Dialog?.TitleFontWeight ?? FontWeights.Normal;
        }

        /// <summary>
        /// Shows the given text in the box until the next accepted edit.
        /// </summary>
        public void ShowCustomTitle(string text)
        {
            customTitle = text;
            RefreshGUI();
        }
    }
}
