/*
 * Wraps a WPF TextBox and computes character indices around the caret's line, and also offers a
 * string-level Replace on its text. EnableTests and InsertTests read SelectionStart and map it
 * through the box's line indexing, while the other three test methods do nothing.
 */
using PrintConductor.Classes;

namespace PrintConductor.Expressions
{
    public class ManagerWrapperExpression : StubCollection
    {
        private global::System.Windows.Controls.TextBox m_TextBox;

        public ManagerWrapperExpression(global::System.Windows.Controls.TextBox textBox) 
        {
            this.m_TextBox = textBox;
        }

        public string Text
        {
            get
            {
                return this.m_TextBox.Text;
            }
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int EnableTests()
        {
            // On the first line, the caret index itself is returned, not 0. On later lines the
            // result is the index of the line's first character: for text "ab\ncd" with the caret
            // at 4, the line is 1 and the method returns 3.
            if (this.m_TextBox.GetLineIndexFromCharacterIndex(this.m_TextBox.SelectionStart) == 0)
            {
                return this.m_TextBox.SelectionStart;
            }

            int line = this.m_TextBox.GetLineIndexFromCharacterIndex(this.m_TextBox.SelectionStart);
            return this.m_TextBox.GetCharacterIndexFromLineIndex(line);
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int InsertTests()
        {
            // On the last line the result is the text length. Otherwise it is one before the next
            // line's start, which is the line's last character: for "ab\ncd" with the caret at 1,
            // the method returns 3 - 1 = 2, the \n.
            if ((this.m_TextBox.LineCount - 1) == this.m_TextBox.GetLineIndexFromCharacterIndex(this.m_TextBox.SelectionStart))
            {
                return this.m_TextBox.Text.Length;
            }
            int line = this.m_TextBox.GetLineIndexFromCharacterIndex(this.m_TextBox.SelectionStart);
            return this.m_TextBox.GetCharacterIndexFromLineIndex(line + 1) - 1;
        }

        public void ExcludeTests()
        {
            /*do nothing*/
        }

        public void SetTests()
        {
            /*do nothing*/
        }

        public void ComputeTests(int reference, int length_pol)
        {
            /*do nothing*/
        }

        public void Replace(int start, int length, string ReplaceWith)
        {
            // Remove and Insert use the same start. String.Remove throws
            // ArgumentOutOfRangeException when start + length passes the end of the text.
            this.m_TextBox.Text = this.m_TextBox.Text.Remove(start, length).Insert(start, ReplaceWith);
        }

        static ManagerWrapperExpression()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
