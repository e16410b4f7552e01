using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Utils.Controls
{
    /// <summary>
    /// Rich text editor of a plain-text template with {Macro} fields. Text is the template, one
    /// paragraph a line; macros whose names were given through AddMacroName are shown in colour.
    /// With IsCFormatInHexadecimal, control characters of Text are edited as C escapes "\xHH"
    /// (and a backslash as "\\").
    /// </summary>
    public class RichTextBoxWithMacros : RichTextBox
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(RichTextBoxWithMacros),
            new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RichTextBoxWithMacros)d).OnTextPropertyChanged()));

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public bool IsCFormatInHexadecimal { get; set; }

        public Brush MacroBrush { get; set; } = Brushes.Blue;

        private readonly HashSet<string> macroNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private static readonly Regex macroRegex = new Regex(@"\{[^{}\r\n]*\}");
        private bool updatingText;

        public RichTextBoxWithMacros()
        {
            AcceptsReturn = true;
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
            TextChanged += (s, e) => UpdateTextFromDocument();
        }

        /// <summary>
        /// Registers a macro name (without braces or arguments) to be shown in colour.
        /// </summary>
        public void AddMacroName(string name)
        {
            if (!string.IsNullOrEmpty(name))
                macroNames.Add(name);
            OnTextPropertyChanged();
        }

        public void InsertMacroAtSelectionOrCaretPosition(string macro)
        {
            TextRange range = Selection;
            range.Text = macro ?? "";
            if (IsMacro(macro))
                range.ApplyPropertyValue(TextElement.ForegroundProperty, MacroBrush);
            Selection.Select(range.End, range.End);
            Focus();
        }

        private bool IsMacro(string text)
        {
            if (text == null || text.Length < 2 || text[0] != '{' || text[text.Length - 1] != '}')
                return false;
            string name = text.Substring(1, text.Length - 2).TrimStart('*');
            int p = name.IndexOf('(');
            return macroNames.Contains(p >= 0 ? name.Substring(0, p) : name);
        }

        private void OnTextPropertyChanged()
        {
            if (updatingText)
                return;
            updatingText = true;
            try
            {
                string text = IsCFormatInHexadecimal ? ToCFormat(Text ?? "") : (Text ?? "");
                var doc = new FlowDocument();
                foreach (string line in text.Replace("\r\n", "\n").Split('\n'))
                {
                    var p = new Paragraph { Margin = new Thickness(0) };
                    int pos = 0;
                    foreach (Match m in macroRegex.Matches(line))
                    {
                        if (m.Index > pos)
                            p.Inlines.Add(new Run(line.Substring(pos, m.Index - pos)));
                        var run = new Run(m.Value);
                        if (IsMacro(m.Value))
                            run.Foreground = MacroBrush;
                        p.Inlines.Add(run);
                        pos = m.Index + m.Length;
                    }
                    if (pos < line.Length)
                        p.Inlines.Add(new Run(line.Substring(pos)));
                    doc.Blocks.Add(p);
                }
                Document = doc;
            }
            finally
            {
                updatingText = false;
            }
        }

        private void UpdateTextFromDocument()
        {
            if (updatingText)
                return;
            updatingText = true;
            try
            {
                string text = new TextRange(Document.ContentStart, Document.ContentEnd).Text;
                // The document's text ends every paragraph with a line break, the last one too.
                if (text.EndsWith("\r\n"))
                    text = text.Substring(0, text.Length - 2);
                Text = IsCFormatInHexadecimal ? FromCFormat(text) : text;
            }
            finally
            {
                updatingText = false;
            }
        }

        private static string ToCFormat(string text)
        {
            var sb = new StringBuilder();
            foreach (char c in text)
            {
                if (c == '\\')
                    sb.Append("\\\\");
                else if (c < 0x20 && c != '\r' && c != '\n')
                    sb.Append("\\x").Append(((int)c).ToString("X2"));
                else
                    sb.Append(c);
            }
            return sb.ToString();
        }

        private static string FromCFormat(string text)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '\\' && i + 1 < text.Length && text[i + 1] == '\\')
                {
                    sb.Append('\\');
                    i++;
                }
                else if (text[i] == '\\' && i + 3 < text.Length && text[i + 1] == 'x'
                    && int.TryParse(text.Substring(i + 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int code))
                {
                    sb.Append((char)code);
                    i += 3;
                }
                else
                    sb.Append(text[i]);
            }
            return sb.ToString();
        }
    }
}
