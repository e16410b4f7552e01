/*
 * Adapts a plain WPF TextBox to the DispatcherImporter members. Its offsets are direct indices
 * into the Text string, so it needs none of the pointer conversion that QueueMethodClass does.
 */
using System;
using System.Windows;
using PrintConductor.Schemes;
using System.Windows.Controls;

namespace PrintConductor.Records
{
    public class ClientImporter : PrintConductor.Serialization.DispatcherImporter
    {
        private TextBox fieldImporter;

        public ClientImporter(TextBox i)
        {
            this.fieldImporter = i;
        }

        public String Text
        {
            get
            {
                return this.fieldImporter.Text;
            }
        }

        public Int32 FindField()
        {
            return this.fieldImporter.SelectionStart;
        }

        public Int32 RevertField()
        {
            return this.fieldImporter.SelectionLength;
        }

        public void PatchSystem()
        {
            this.fieldImporter.BeginChange();
        }
        public void SortSystem()
        {
            this.fieldImporter.EndChange();
        }

        /// <summary>
        /// The second argument is a length, matching QueueMethodClass, where map is added to last.
        /// </summary>
        public void VisitSystem(Int32 indexOf_asset, Int32 no__attr)
        {
            this.fieldImporter.Select(indexOf_asset, no__attr);
        }
   
        public void Replace(Int32 start, Int32 length, String ReplaceWith)
        {
            // Rebuilds the whole string around the span: for Text "abcdef", start 2, length 3 and
            // "X", it yields "ab" + "X" + "f" = "abXf". Substring throws if start + length exceeds
            // the text length.
            this.fieldImporter.Text = this.fieldImporter.Text.Substring(0, start) + ReplaceWith + this.fieldImporter.Text.Substring(start + length);
        }
    }
}
