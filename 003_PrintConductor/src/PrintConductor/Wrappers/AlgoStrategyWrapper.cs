/*
 * Wraps a WPF RichTextBox and works in insertion-position counts from the document start rather
 * than in string indices. MoveForward turns such a count into a TextPointer. Replace uses it to
 * overwrite a span, and ComputeTests uses both to re-indent the selected text and insert a line
 * break with four spaces at a given position. EnableTests and InsertTests derive symbol offsets
 * from the selection start, and Text reads a range spanning the document captured in the
 * constructor.
 */
using PrintConductor.Classes;

namespace PrintConductor.Wrappers
{
    public class AlgoStrategyWrapper : StubCollection
    {
        private global::System.Windows.Controls.RichTextBox m_RichTextBox;
        private global::System.Windows.Documents.TextRange m_TextRange;

        public AlgoStrategyWrapper(global::System.Windows.Controls.RichTextBox richTextBox)
        {
            this.m_RichTextBox = richTextBox;
            // The range is built once, from the document present when the wrapper is constructed.
            this.m_TextRange = new global::System.Windows.Documents.TextRange(this.m_RichTextBox.Document.ContentStart, this.m_RichTextBox.Document.ContentEnd);
        }

        public string Text
        {
            get
            {
                return this.m_TextRange.Text;
            }
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int EnableTests()
        {
            var box = this.m_RichTextBox;
            System.Windows.Documents.TextPointer selected_start = box.Selection.Start;
            if (selected_start.GetLineStartPosition(0).CompareTo(this.m_RichTextBox.Document.ContentStart) == 0)
            {
                // GetOffsetToPosition counts from the pointer back to ContentStart, so the value
                // is zero or negative before the +2. The first-line case measures from the caret,
                // the other case from the selection start.
                return this.m_RichTextBox.CaretPosition.GetOffsetToPosition(this.m_RichTextBox.Document.ContentStart) + 2;
            }
            return selected_start.GetOffsetToPosition(this.m_RichTextBox.Document.ContentStart) + 2;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int InsertTests()
        {
            var box = this.m_RichTextBox;
            System.Windows.Documents.TextPointer selected_start = box.Selection.Start;
            // This branch runs when the selection's line start compares equal to ContentEnd.
            // Otherwise the result is the offset from the selection start to the caret plus 2.
            if (selected_start.GetLineStartPosition(0).CompareTo(this.m_RichTextBox.Document.ContentEnd) == 0)
            {
                return selected_start.GetOffsetToPosition(this.m_RichTextBox.Document.ContentStart) + 1;
            }
            return selected_start.GetOffsetToPosition(this.m_RichTextBox.CaretPosition) + 1 + 1;
        }

        public void ExcludeTests()
        {
            /*do nothing*/
        }

        public void SetTests()
        {
            /*do nothing*/
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void ComputeTests(int start_ident, int selection_start)
        {
            object text = this.m_RichTextBox.Selection.Text;
            System.Windows.Documents.TextPointer start_print = MoveForward(this.m_RichTextBox.Document.ContentStart, start_ident);
            // GetIndentCount yields zero or a positive number; StringBuilder.Insert throws
            // ArgumentOutOfRangeException for a negative count.
            var indent_count = GetIndentCount(this.m_RichTextBox.Document.ContentStart, start_print);
            string new_sel_text = text as string;
            // The block holds indent_count copies of a newline followed by one space, so 2 gives
            // "\n \n "; new_indent is four spaces.
            string textblock_indent = new System.Text.StringBuilder().Insert(0, "\n" + ' ', indent_count).ToString();
            string new_indent = new System.Text.StringBuilder().Insert(0, " ", 4).ToString();
            text = textblock_indent;
            object new_line = text;
            // Each line break in the selection becomes that block plus four spaces: with
            // indent_count 1, "a\nb" becomes "a\n     b", a newline followed by five spaces.
            new_sel_text = new_sel_text.Replace("\n", new_line + new_indent);

            this.m_RichTextBox.Selection.Text = new_sel_text;
            // The selection is rewritten first. The CRLF and four spaces are then inserted at
            // start_ident, counted in insertion positions on the already edited document.
            this.Replace(start_ident, 0, StubCollection.CRLF + new_indent);
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void OnLoaded(object sender, global::System.Windows.RoutedEventArgs e)
        {
            {
                var box = this.m_RichTextBox;
                // Setting the page width to twice the control's current width, for example 300 to
                // 600, gives lines more room than the visible area before they wrap.
                box.Document.PageWidth = box.ActualWidth * 2;
            }
        }

        public void Replace(int start, int length, string ReplaceWith)
        {
            // start and length count insertion positions, so they need not match indices into the
            // Text string.
            global::System.Windows.Documents.TextPointer range_start = MoveForward(this.m_RichTextBox.Document.ContentStart, start);
            global::System.Windows.Documents.TextPointer range_end = MoveForward(range_start, length);
            new global::System.Windows.Documents.TextRange(range_start, range_end).Text = ReplaceWith;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static global::System.Windows.Documents.TextPointer MoveForward(global::System.Windows.Documents.TextPointer start, int count)
        {
            global::System.Windows.Documents.TextPointer result = start;
            // A count of zero or less returns start itself. GetNextInsertionPosition yields null
            // at the end of the content, so count must not run past it.
            for (int i_idx = 1; i_idx <= count; i_idx++)
            {
                result = result.GetNextInsertionPosition(global::System.Windows.Documents.LogicalDirection.Forward);
            }
            return result;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static int GetIndentCount(global::System.Windows.Documents.TextPointer start, global::System.Windows.Documents.TextPointer position)
        {
            var pointer = position;
            string start_line_text = pointer.GetTextInRun(global::System.Windows.Documents.LogicalDirection.Backward);
            // Both branches return the same symbol offset from start to position, so the run text
            // read above does not change the result; element boundaries count toward that offset
            // as well as characters.
            if (start_line_text == "\n")
            {
                return start.GetOffsetToPosition(position);
            }
            return start.GetOffsetToPosition(position);
        }

        static AlgoStrategyWrapper()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
