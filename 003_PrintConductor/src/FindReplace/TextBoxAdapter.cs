using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace FindReplace {
    /// <summary>
    /// Adapter over a plain TextBox so shared editing logic can read text, the selection range and
    /// replace text the same way as for a rich text box.
    /// </summary>
    public class TextBoxAdapter : IEditor {
        private TextBox textBox;

        /// <summary>
        /// NoInlining keeps each member a real call, so it appears as its own frame in stack
        /// traces.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public TextBoxAdapter(TextBox textBox) {
            this.textBox = textBox;
        }

        public string Text {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => textBox.Text;
        }

        public int SelectionStart {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => textBox.SelectionStart;
        }

        public int SelectionLength {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => textBox.SelectionLength;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void BeginChange() {
            textBox.BeginChange();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void EndChange() {
            textBox.EndChange();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Select(int start, int length) {
            textBox.Select(start, length);
            textBox.ScrollToLine(textBox.GetLineIndexFromCharacterIndex(start));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith) {
            // Through the selection, so the replacement is one undo step of the text box.
            textBox.Select(start, length);
            textBox.SelectedText = ReplaceWith;
        }
    }
}
