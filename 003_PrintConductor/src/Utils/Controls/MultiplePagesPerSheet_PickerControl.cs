using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
    /// <summary>
    /// Picker panel for the pages-per-sheet layout (Tp_PagesCollage): on or off, pages across and
    /// down, and the spaces between them. Edits go straight into clg; Cancel puts back the copy
    /// taken when the drop-down opened.
    /// </summary>
    public class MultiplePagesPerSheet_PickerControl : CustomDialogPickerBase
    {
        public Tp_PagesCollage clg = new Tp_PagesCollage();

        private Tp_PagesCollage saved;
        private readonly CheckBox enabled_cbx = new CheckBox { Content = "Several pages per sheet", Margin = new Thickness(0, 0, 0, 4) };
        private readonly TextBox hor_edt = new TextBox();
        private readonly TextBox ver_edt = new TextBox();
        private readonly TextBox horSpace_edt = new TextBox();
        private readonly TextBox verSpace_edt = new TextBox();

        public MultiplePagesPerSheet_PickerControl()
        {
            var grid = new Grid();
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            grid.ColumnDefinitions.Add(new ColumnDefinition { MinWidth = 60 });
            AddRow(grid, enabled_cbx, null);
            AddRow(grid, new TextBlock { Text = "Pages across:" }, hor_edt);
            AddRow(grid, new TextBlock { Text = "Pages down:" }, ver_edt);
            AddRow(grid, new TextBlock { Text = "Horizontal space:" }, horSpace_edt);
            AddRow(grid, new TextBlock { Text = "Vertical space:" }, verSpace_edt);
            Content = grid;

            enabled_cbx.Click += (s, e) => clg.enabled = enabled_cbx.IsChecked == true;
            hor_edt.TextChanged += (s, e) => clg.horPagesOnTheSheet = ParseInt(hor_edt.Text, clg.horPagesOnTheSheet);
            ver_edt.TextChanged += (s, e) => clg.verPagesOnTheSheet = ParseInt(ver_edt.Text, clg.verPagesOnTheSheet);
            horSpace_edt.TextChanged += (s, e) => clg.horSpace = ParseDecimal(horSpace_edt.Text, clg.horSpace);
            verSpace_edt.TextChanged += (s, e) => clg.verSpace = ParseDecimal(verSpace_edt.Text, clg.verSpace);
            ShowData();
        }

        private static void AddRow(Grid grid, FrameworkElement label, FrameworkElement edit)
        {
            int row = grid.RowDefinitions.Count;
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            Grid.SetRow(label, row);
            grid.Children.Add(label);
            if (edit == null)
            {
                Grid.SetColumnSpan(label, 2);
                return;
            }
            label.Margin = new Thickness(0, 2, 4, 2);
            edit.Margin = new Thickness(0, 2, 0, 2);
            Grid.SetRow(edit, row);
            Grid.SetColumn(edit, 1);
            grid.Children.Add(edit);
        }

        private static int ParseInt(string text, int old) => int.TryParse(text, out int v) && v > 0 ? v : old;

        private static decimal ParseDecimal(string text, decimal old) => decimal.TryParse(text, out decimal v) && v >= 0 ? v : old;

        private void ShowData()
        {
            enabled_cbx.IsChecked = clg.enabled;
            hor_edt.Text = clg.horPagesOnTheSheet.ToString(CultureInfo.CurrentCulture);
            ver_edt.Text = clg.verPagesOnTheSheet.ToString(CultureInfo.CurrentCulture);
            horSpace_edt.Text = clg.horSpace.ToString(CultureInfo.CurrentCulture);
            verSpace_edt.Text = clg.verSpace.ToString(CultureInfo.CurrentCulture);
        }

        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            clg.Get(ini, section, entryNamePrefix);
            ShowData();
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            clg.Set(ini, section, entryNamePrefix);
        }

        public override void UpdateData(ActualData data)
        {
            switch (data)
            {
                case ActualData.Initialized:
                    saved = clg.Clone();
                    ShowData();
                    break;
                case ActualData.Canceled:
                    if (saved != null)
                        clg = saved;
                    ShowData();
                    break;
            }
        }

        public override string Title => clg.enabled ? clg.horPagesOnTheSheet + " x " + clg.verPagesOnTheSheet : "Off";

        public override bool IsDefault => !clg.enabled;
    }
}
