using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace FindReplace {
    /// <summary>
    /// Rich text counterpart of TextBoxAdapter, exposing the same members over a RichTextBox.
    /// Offsets count the characters of the document's plain text, where every paragraph ends with
    /// a line break.
    /// </summary>
    public class RichTextBoxAdapter : IEditor {
        private RichTextBox richTextBox;

        private TextRange textRange;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RichTextBoxAdapter(RichTextBox richTextBox) {
            this.richTextBox = richTextBox;
            richTextBox.TextChanged += OnTextChanged;
        }

        /// <summary>
        /// The whole document as plain text, read once after each change.
        /// </summary>
        public string Text {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get {
                if (textRange == null)
                    textRange = new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd);
                return textRange.Text;
            }
        }

        public int SelectionStart {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => GetTextLength(richTextBox.Document.ContentStart, richTextBox.Selection.Start);
        }

        public int SelectionLength {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => GetTextLength(richTextBox.Selection.Start, richTextBox.Selection.End);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void BeginChange() {
            richTextBox.BeginChange();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void EndChange() {
            richTextBox.EndChange();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Select(int start, int length) {
            TextPointer begin = GetPositionAtOffset(richTextBox.Document.ContentStart, start);
            TextPointer end = GetPositionAtOffset(begin, length);
            richTextBox.Selection.Select(begin, end);
            begin.Paragraph?.BringIntoView();
        }

        /// <summary>
        /// Drops the cached text; the document or its content has changed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnTextChanged(object sender, RoutedEventArgs e) {
            textRange = null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith) {
            Select(start, length);
            richTextBox.Selection.Text = ReplaceWith;
        }

        /// <summary>
        /// The position that lies offset plain-text characters after pointer. A paragraph or line
        /// break counts as the two characters of "\r\n", as in Text.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static TextPointer GetPositionAtOffset(TextPointer pointer, int offset) {
            while (true) {
                TextPointerContext context = pointer.GetPointerContext(LogicalDirection.Forward);
                if (context == TextPointerContext.None)
                    return pointer;
                if (context == TextPointerContext.Text) {
                    int run = pointer.GetTextRunLength(LogicalDirection.Forward);
                    if (offset <= run)
                        return pointer.GetPositionAtOffset(offset, LogicalDirection.Forward);
                    offset -= run;
                }
                else if (offset == 0) {
                    return pointer;
                }
                else if ((context == TextPointerContext.ElementEnd && pointer.Parent is Paragraph)
                    || (context == TextPointerContext.ElementStart && pointer.GetAdjacentElement(LogicalDirection.Forward) is LineBreak)) {
                    offset = System.Math.Max(0, offset - 2);
                }
                pointer = pointer.GetNextContextPosition(LogicalDirection.Forward);
            }
        }

        /// <summary>
        /// Number of plain-text characters between two positions.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int GetTextLength(TextPointer start, TextPointer end) => new TextRange(start, end).Text.Length;

    }
}
