using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Utils.Controls
{
    /// <summary>
    /// One line of a log file written by Logger: the class of its span (the record's level, ""
    /// for none) and its text without markup.
    /// </summary>
    public class LogRecord
    {
        public string Level { get; set; }
        public string Text { get; set; }
        public override string ToString() => Text;
    }

    /// <summary>
    /// Viewer of a Logger HTML log file, a record a line. A record whose span class is the id of a
    /// level in LevelIds is shown only while that level's Enable_ flag is set; other records are
    /// always shown. Two tabs show the records and the plain text.
    /// </summary>
    public class LogViewerControl : UserControl
    {
        /// <summary>
        /// Level name to span class id; the levels that Logger writes are filled in, the
        /// application adds the ids of its own levels.
        /// </summary>
        public readonly Dictionary<string, string> LevelIds = new Dictionary<string, string>
        {
            { "info", Logger.infAttr.id }, { "details", Logger.dtsAttr.id }, { "succ", Logger.okeAttr.id },
            { "warn", Logger.wrnAttr.id }, { "err", Logger.errAttr.id }, { "fatal", Logger.ftlAttr.id },
            { "dbg", Logger.dbgAttr.id },
        };

        private readonly HashSet<string> enabled = new HashSet<string>
            { "trace", "dbg", "info", "details", "warn", "err", "fatal", "succ", "jobok", "jobSomeFailed", "joberr" };

        public ObservableCollection<LogRecord> LogList { get; } = new ObservableCollection<LogRecord>();

        private readonly TextBlock header = new TextBlock { Margin = new Thickness(2) };
        private readonly TabControl tabs = new TabControl();
        private readonly TextBox text = new TextBox { IsReadOnly = true, FontFamily = new FontFamily("Consolas, Courier New"),
            HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };

        public LogViewerControl()
        {
            var list = new ListBox { ItemsSource = LogList, FontFamily = new FontFamily("Consolas, Courier New") };
            tabs.Items.Add(new TabItem { Header = "Records", Content = list });
            tabs.Items.Add(new TabItem { Header = "Text", Content = text });
            var panel = new DockPanel();
            DockPanel.SetDock(header, Dock.Top);
            panel.Children.Add(header);
            panel.Children.Add(tabs);
            Content = panel;
        }

        public string Text
        {
            get { return text.Text; }
            set { text.Text = value; }
        }

        /// <summary>
        /// Whether the line above the records that names the file is shown.
        /// </summary>
        public bool ShowHeader
        {
            get { return header.Visibility == Visibility.Visible; }
            set { header.Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }

        /// <summary>
        /// Leaves the records view alone, without the tab strip.
        /// </summary>
        public void HideTabControl()
        {
            tabs.SelectedIndex = 0;
            foreach (TabItem ti in tabs.Items)
                ti.Visibility = Visibility.Collapsed;
        }

        public void DisableAllRecordsExcept()
        {
            enabled.Clear();
        }

        public bool Enable_trace { get { return Get("trace"); } set { Set("trace", value); } }
        public bool Enable_dbg { get { return Get("dbg"); } set { Set("dbg", value); } }
        public bool Enable_info { get { return Get("info"); } set { Set("info", value); } }
        public bool Enable_details { get { return Get("details"); } set { Set("details", value); } }
        public bool Enable_warn { get { return Get("warn"); } set { Set("warn", value); } }
        public bool Enable_err { get { return Get("err"); } set { Set("err", value); } }
        public bool Enable_fatal { get { return Get("fatal"); } set { Set("fatal", value); } }
        public bool Enable_succ { get { return Get("succ"); } set { Set("succ", value); } }
        public bool Enable_jobok { get { return Get("jobok"); } set { Set("jobok", value); } }
        public bool Enable_jobSomeFailed { get { return Get("jobSomeFailed"); } set { Set("jobSomeFailed", value); } }
        public bool Enable_joberr { get { return Get("joberr"); } set { Set("joberr", value); } }

        private bool Get(string level) => enabled.Contains(level);

        private void Set(string level, bool on)
        {
            if (on)
                enabled.Add(level);
            else
                enabled.Remove(level);
        }

        private static readonly Regex styleRegex = new Regex("<style[^>]*>.*?</style>", RegexOptions.Singleline | RegexOptions.IgnoreCase);
        private static readonly Regex classRegex = new Regex("<span class='([^']*)'>");
        private static readonly Regex tagRegex = new Regex("<[^>]*>");

        /// <summary>
        /// Reads the file (also while the logger holds it open) and shows its enabled records.
        /// </summary>
        public void LoadFromFile(string path)
        {
            string content = "";
            try
            {
                using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                using (var reader = new StreamReader(fs, Encoding.UTF8))
                    content = reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                content = ex.Message;
            }

            var hidden = new HashSet<string>(LevelIds.Where(l => !enabled.Contains(l.Key)).Select(l => l.Value));
            LogList.Clear();
            var sb = new StringBuilder();
            foreach (string line in styleRegex.Replace(content, "").Split('\n'))
            {
                Match m = classRegex.Match(line);
                var record = new LogRecord { Level = m.Success ? m.Groups[1].Value : "", Text = WebUtility.HtmlDecode(tagRegex.Replace(line.TrimEnd('\r'), "")) };
                if (hidden.Contains(record.Level))
                    continue;
                LogList.Add(record);
                sb.AppendLine(record.Text);
            }
            Text = sb.ToString();
            header.Text = path;
        }
    }
}
