/*
 * Wraps a WPF RichTextBox so that callers can work in plain-text character offsets. TextPointer
 * offsets count symbols, including element boundaries, rather than characters. ReflectUtils
 * therefore measures the text length from the document start, and SelectUtils steps a pointer
 * forward until that length is reached. Select highlights the match in yellow and hooks a handler
 * that clears the highlight on the next selection change. Replace maps offsets the same way and
 * overwrites the text.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace FindReplace
{
    public class RichTextBoxAdapter : IEditor
    {
        #region Variables
        RichTextBox _UtilsModel = null;
        /// <summary>
        /// Range that the last Select highlighted; FindUtils clears its background.
        /// </summary>
        TextRange m_AuthenticationModel = null;

        #endregion Variables



        #region Constructors

        public RichTextBoxAdapter (RichTextBox info)
        {
            _UtilsModel = info;
        }

        #endregion Constructors



        #region Properties

        public string Text
        {
            get 
            {
                // Offsets in this class count characters of this same TextRange text, paragraph
                // breaks included.
                return new TextRange ( 
                     _UtilsModel.Document.ContentStart, 
                     _UtilsModel.Document.ContentEnd).Text;

            }
        }

        #endregion Properties



        #region Methods

        public int SelectionStart
        {
            get { return ReflectUtils
            (_UtilsModel.Document.ContentStart, 
            _UtilsModel.Selection.Start); }
        }

        public int SelectionLength => _UtilsModel.Selection.Text.Length;

        /// <summary>
        /// Paired with EndChange so edits in between form one change block.
        /// </summary>
        public void BeginChange()
        {
            _UtilsModel.BeginChange();
        }

        public void EndChange()
        {
            _UtilsModel.EndChange();
        }

        public void Select(int no_setup, int col_counter)
        {
            TextPointer start = _UtilsModel.Document.ContentStart;

            // Both ends are mapped from the document start, so Select(5, 3) covers characters 5, 6
            // and 7.
            _UtilsModel.Selection.Select(
                SelectUtils(start, no_setup),
                SelectUtils(start, no_setup + col_counter));

            _UtilsModel.ScrollToVerticalOffset (_UtilsModel.Selection.Start.GetCharacterRect(LogicalDirection.Forward).Top);

            _UtilsModel.Selection.ApplyPropertyValue(TextElement.BackgroundProperty, Brushes.Yellow);

            m_AuthenticationModel = new TextRange (_UtilsModel.Selection.Start, _UtilsModel.Selection.End); 


            // This is subscribed after the selection is set, so Select's own selection change does
            // not clear the highlight at once.
            _UtilsModel.SelectionChanged += FindUtils;
        }

        void FindUtils(object sender, RoutedEventArgs e)
        {
            m_AuthenticationModel.ApplyPropertyValue (TextElement.BackgroundProperty, null);
            // Detaching here makes the handler run once for each Select call.
            _UtilsModel.SelectionChanged -= FindUtils;
        }


        /// <summary>
        /// start and length are plain-text character offsets, counted like SelectionStart and
        /// SelectionLength.
        /// </summary>
        public void Replace(int start, int length, string ReplaceWith)
        {
            TextPointer zero = _UtilsModel.Document.ContentStart;
            TextRange serv = new TextRange(SelectUtils(zero, start), SelectUtils(zero, start + length));
            serv.Text = ReplaceWith;
        }

        /// <summary>
        /// GetPositionAtOffset counts symbols, so the range may hold fewer than second characters.
        /// The loop then advances one symbol at a time until the text length reaches second or no
        /// next position exists.
        /// </summary>
        static TextPointer SelectUtils(TextPointer res, int second)
        {
            TextPointer end = res.GetPositionAtOffset(second);

             while (new TextRange(res, end).Text.Length < second)
            {
                if (end.GetPositionAtOffset(1, LogicalDirection.Forward) == null) 
                    break; 
                end = end.GetPositionAtOffset(1, LogicalDirection.Forward);
            }
            return end; 
        }

        /// <summary>
        /// Returns the number of plain-text characters between the two pointers.
        /// </summary>
        static int ReflectUtils(TextPointer last, TextPointer caller)
        {
            return (new TextRange(last, caller)).Text.Length;
        }

        #endregion Methods
    }

}
