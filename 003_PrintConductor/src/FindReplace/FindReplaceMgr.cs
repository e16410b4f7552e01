using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace FindReplace {
    /// <summary>
    /// Find and replace over one editor (a TextBoxAdapter or RichTextBoxAdapter). Owns a small
    /// modeless dialog; F3 finds the next match, Ctrl+H opens the dialog as Replace.
    /// </summary>
    public class FindReplaceMgr {
        public static readonly RoutedCommand FindNextCommand = new RoutedCommand("FindNext", typeof(FindReplaceMgr),
            new InputGestureCollection { new KeyGesture(Key.F3) });

        public FindReplaceMgr() {
            ReplaceBinding = new CommandBinding(ApplicationCommands.Replace, (s, e) => ShowAsReplace());
            FindNextBinding = new CommandBinding(FindNextCommand, (s, e) => FindNext());
        }

        /// <summary>
        /// The editor searched in; an IEditor.
        /// </summary>
        public object CurrentEditor { get; set; }

        public Window OwnerWindow { get; set; }

        /// <summary>
        /// Called with the find/replace window when it is created, before its content is built
        /// (the app gives it its window style here).
        /// </summary>
        public Action<Window> BeforeInitializeComponent { get; set; }

        /// <summary>
        /// Whether the dialog offers a choice of where to search. With the single CurrentEditor
        /// there is nothing to choose, so the dialog shows no such choice either way.
        /// </summary>
        public bool ShowSearchIn { get; set; } = true;

        /// <summary>
        /// Where the dialog opens; NaN leaves the placement to the window manager.
        /// </summary>
        public double WindowLeft { get; set; } = double.NaN;
        public double WindowTop { get; set; } = double.NaN;

        public string TextToFind { get; set; } = "";
        public string ReplacementText { get; set; } = "";
        public bool CaseSensitive { get; set; }
        public bool WholeWord { get; set; }

        public CommandBinding ReplaceBinding { get; private set; }
        public CommandBinding FindNextBinding { get; private set; }

        private FindReplaceDialog dialog;

        public void ShowAsFind() => ShowDialog(false);

        public void ShowAsReplace() => ShowDialog(true);

        private void ShowDialog(bool replace) {
            if (dialog == null) {
                dialog = new FindReplaceDialog(this);
                dialog.Closed += (s, e) => dialog = null;
                if (OwnerWindow != null && OwnerWindow.IsVisible)
                    dialog.Owner = OwnerWindow;
            }
            if (!double.IsNaN(WindowLeft))
                dialog.Left = WindowLeft;
            if (!double.IsNaN(WindowTop))
                dialog.Top = WindowTop;
            dialog.SetMode(replace);
            dialog.Show();
            dialog.Activate();
        }

        /// <summary>
        /// Index of the next match at or after start, wrapping to the beginning once; -1 when there
        /// is none.
        /// </summary>
        public int FindIn(string text, int start) {
            if (string.IsNullOrEmpty(TextToFind) || string.IsNullOrEmpty(text))
                return -1;
            int i = Find(text, Math.Min(start, text.Length));
            return i >= 0 || start == 0 ? i : Find(text, 0);
        }

        private int Find(string text, int start) {
            StringComparison cmp = CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            for (int i = text.IndexOf(TextToFind, start, cmp); i >= 0; i = text.IndexOf(TextToFind, i + 1, cmp)) {
                if (!WholeWord || IsWordAt(text, i, TextToFind.Length))
                    return i;
            }
            return -1;
        }

        private static bool IsWordAt(string text, int start, int length) {
            bool left = start == 0 || !char.IsLetterOrDigit(text[start - 1]);
            bool right = start + length >= text.Length || !char.IsLetterOrDigit(text[start + length]);
            return left && right;
        }

        /// <summary>
        /// Selects the next match after the current selection; false when there is none.
        /// </summary>
        public bool FindNext() {
            IEditor ed = CurrentEditor as IEditor;
            if (ed == null)
                return false;
            if (string.IsNullOrEmpty(TextToFind)) {
                ShowAsFind();
                return false;
            }
            int i = FindIn(ed.Text, ed.SelectionStart + ed.SelectionLength);
            if (i < 0) {
                MessageBox.Show(dialog ?? OwnerWindow, "\"" + TextToFind + "\" was not found.", "Find");
                return false;
            }
            ed.Select(i, TextToFind.Length);
            return true;
        }

        /// <summary>
        /// Replaces the selection when it is a match, then selects the next match.
        /// </summary>
        public void Replace() {
            IEditor ed = CurrentEditor as IEditor;
            if (ed == null || string.IsNullOrEmpty(TextToFind))
                return;
            if (ed.SelectionLength == TextToFind.Length && FindIn(ed.Text, ed.SelectionStart) == ed.SelectionStart)
                ed.Replace(ed.SelectionStart, ed.SelectionLength, ReplacementText ?? "");
            FindNext();
        }

        /// <summary>
        /// Replaces every match from the beginning as one edit; returns how many were replaced.
        /// </summary>
        public int ReplaceAll() {
            IEditor ed = CurrentEditor as IEditor;
            if (ed == null || string.IsNullOrEmpty(TextToFind))
                return 0;
            string with = ReplacementText ?? "";
            int count = 0;
            ed.BeginChange();
            try {
                for (int i = Find(ed.Text, 0); i >= 0; i = Find(ed.Text, i + with.Length)) {
                    ed.Replace(i, TextToFind.Length, with);
                    count++;
                }
            }
            finally {
                ed.EndChange();
            }
            return count;
        }
    }

    /// <summary>
    /// The find/replace window, built in code: the search text, the replacement (Replace mode
    /// only), the two options and the buttons.
    /// </summary>
    internal class FindReplaceDialog : Window {
        private readonly FindReplaceMgr mgr;
        private readonly TextBox find = new TextBox { Margin = new Thickness(4) };
        private readonly TextBox replace = new TextBox { Margin = new Thickness(4) };
        private readonly Label replaceLabel = new Label { Content = "Replace with:" };
        private readonly CheckBox caseSensitive = new CheckBox { Content = "Match case", Margin = new Thickness(4) };
        private readonly CheckBox wholeWord = new CheckBox { Content = "Whole word", Margin = new Thickness(4) };
        private readonly StackPanel replaceButtons = new StackPanel { Orientation = Orientation.Horizontal };

        public FindReplaceDialog(FindReplaceMgr mgr) {
            this.mgr = mgr;
            mgr.BeforeInitializeComponent?.Invoke(this);
            Width = 360;
            SizeToContent = SizeToContent.Height;
            ResizeMode = ResizeMode.NoResize;
            ShowInTaskbar = false;
            WindowStyle = WindowStyle.ToolWindow;

            find.Text = mgr.TextToFind;
            replace.Text = mgr.ReplacementText;
            caseSensitive.IsChecked = mgr.CaseSensitive;
            wholeWord.IsChecked = mgr.WholeWord;

            var grid = new Grid { Margin = new Thickness(6) };
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            for (int r = 0; r < 4; r++)
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            Add(grid, new Label { Content = "Find what:" }, 0, 0);
            Add(grid, find, 0, 1);
            Add(grid, replaceLabel, 1, 0);
            Add(grid, replace, 1, 1);
            var options = new StackPanel { Orientation = Orientation.Horizontal };
            options.Children.Add(caseSensitive);
            options.Children.Add(wholeWord);
            Add(grid, options, 2, 1);

            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            buttons.Children.Add(MakeButton("Find next", () => { Take(); mgr.FindNext(); }, true));
            replaceButtons.Children.Add(MakeButton("Replace", () => { Take(); mgr.Replace(); }, false));
            replaceButtons.Children.Add(MakeButton("Replace all", () => {
                Take();
                MessageBox.Show(this, mgr.ReplaceAll() + " occurrence(s) replaced.", "Replace");
            }, false));
            buttons.Children.Add(replaceButtons);
            buttons.Children.Add(MakeButton("Close", Close, false));
            Add(grid, buttons, 3, 1);
            Content = grid;
            PreviewKeyDown += (s, e) => { if (e.Key == Key.Escape) Close(); };
        }

        public void SetMode(bool replaceMode) {
            Title = replaceMode ? "Replace" : "Find";
            Visibility v = replaceMode ? Visibility.Visible : Visibility.Collapsed;
            replace.Visibility = replaceLabel.Visibility = replaceButtons.Visibility = v;
            find.Focus();
            find.SelectAll();
        }

        private void Take() {
            mgr.TextToFind = find.Text;
            mgr.ReplacementText = replace.Text;
            mgr.CaseSensitive = caseSensitive.IsChecked == true;
            mgr.WholeWord = wholeWord.IsChecked == true;
        }

        private static void Add(Grid grid, UIElement element, int row, int column) {
            Grid.SetRow(element, row);
            Grid.SetColumn(element, column);
            grid.Children.Add(element);
        }

        private static Button MakeButton(string caption, Action click, bool isDefault) {
            var b = new Button { Content = caption, MinWidth = 75, Margin = new Thickness(4), IsDefault = isDefault };
            b.Click += (s, e) => click();
            return b;
        }
    }
}
