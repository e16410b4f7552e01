/*
 * Adapts a WPF RichTextBox to the DispatcherImporter members, so callers can read the text, read
 * and set the selection, highlight a match and replace a span using plain-text character offsets.
 * SetValue and IncludeValue convert between those character counts and TextPointers, which also
 * count element boundaries. VisitSystem highlights the chosen span until the next selection
 * change, and PatchSystem and SortSystem are meant to bracket a batch of edits as a pair.
 */
using System;
using PrintConductor.Schemes;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Documents;

namespace PrintConductor.Classes
{
    public class QueueMethodClass : PrintConductor.Serialization.DispatcherImporter
    {
        #region IR_Stuff
        private RichTextBox systemImporter;
        #endregion IR_Stuff


        /// <summary>
        /// Span highlighted by the last VisitSystem call, kept so ResetValue can clear its
        /// background later.
        /// </summary>
        private TextRange recordImporter;
        

        public QueueMethodClass(RichTextBox def)
        {
            this.systemImporter = def;
        }

        public String Text
        {
            get
            {
                return new TextRange(this.systemImporter.Document.ContentStart, this.systemImporter.Document.ContentEnd).Text;
            }
        }

        public Int32 FindField()
        {
            // Counts plain-text characters from the document start to the selection, so the result
            // indexes into Text rather than counting TextPointer symbols.
            return IncludeValue(this.systemImporter.Document.ContentStart, this.systemImporter.Selection.Start);
        }

        public Int32 RevertField()
        {
            return this.systemImporter.Selection.Text.Length;
        }

        public void PatchSystem()
        {
            this.systemImporter.BeginChange();
        }
        public void SortSystem()
        {
            this.systemImporter.EndChange();
        }
        
        /// <summary>
        /// last is the start offset and map the length, both counted in plain-text characters.
        /// </summary>
        public void VisitSystem(Int32 last, Int32 map)
        {
            TextPointer doc = this.systemImporter.Document.ContentStart;
            this.systemImporter.Selection.Select(SetValue(doc, last), SetValue(doc, last + map));
            this.systemImporter.ScrollToVerticalOffset(this.systemImporter.Selection.Start.GetCharacterRect(LogicalDirection.Forward).Top);


            this.systemImporter.Selection.ApplyPropertyValue(TextElement.BackgroundProperty, Brushes.Yellow);
            this.recordImporter = new TextRange(this.systemImporter.Selection.Start, this.systemImporter.Selection.End);

            // Subscribed only after Select, so the selection made here does not immediately clear
            // its own highlight.
            this.systemImporter.SelectionChanged += this.ResetValue;
        }

        private void ResetValue(object sender, RoutedEventArgs e)
        {
            this.recordImporter.ApplyPropertyValue(TextElement.BackgroundProperty, null);
            // Unsubscribes itself, so the highlight is cleared once, on the first later selection
            // change.
            this.systemImporter.SelectionChanged -= this.ResetValue;
        }

        public void Replace(Int32 start, Int32 length, String ReplaceWith)
        {
            TextPointer init = this.systemImporter.Document.ContentStart;
            // Both ends go through SetValue, so start and length are plain-text offsets matching
            // FindField and Text.
            TextRange res = new TextRange(SetValue(init, start), SetValue(init, start + length));
            res.Text = ReplaceWith;
        }

        private static TextPointer SetValue(TextPointer ident, int cont)
        {
            // GetPositionAtOffset counts element start and end tags as symbols, so the pointer can
            // fall short of cont text characters. The loop moves it forward one symbol at a time
            // until the text between the two pointers is cont characters long or no next position
            // exists. For example, with a paragraph and a run opening before the first character,
            // offset 3 covers one character, so the pointer advances two more symbols.
            TextPointer _idx = ident.GetPositionAtOffset(cont);
            while (new TextRange(ident, _idx).Text.Length < cont)
            {
                if ((_idx.GetPositionAtOffset(1, LogicalDirection.Forward)) == null)
                    break;
                _idx = _idx.GetPositionAtOffset(1, LogicalDirection.Forward);
            }
            return _idx;
        }
        private static Int32 IncludeValue(TextPointer a, TextPointer b)
        {
            return new TextRange(a, b).Text.Length;
        }
    }
}
