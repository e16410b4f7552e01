/*
 * A SetterProducerImporter that keeps a RichTextBox field and a TextRange field, with a read-only
 * Text property, two int-returning methods, a replace over a start, length and replacement string,
 * and two static helpers that go between TextPointers and ints. The bodies shown return null or 0,
 * or do nothing, and the constructor body is empty, so both fields stay null.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Controls.Primitives;
using PrintConductor.Converters;
using PrintConductor.Database;
using PrintConductor.Importers;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;

namespace PrintConductor.Mappers
{
    public class AttributeClient : SetterProducerImporter
    {
        private RichTextBox m_ConfigClient;
        private TextRange _ComposerClient;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public AttributeClient(RichTextBox reference)
        {
        }

        /// <summary>
        /// Has no setter, and its getter returns null rather than text from either field.
        /// </summary>
        public string Text
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
        }

        /// <summary>
        /// This method and SelectRef both return 0 on every call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int ListRef() =>
            0;
            [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int SelectRef() =>
            0;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void InterruptRef()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CalculateRef()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PublishRef(int index_def, int previous_caller)
        {
        }

        /// <summary>
        /// Its signature matches RoutedEventHandler, so it can be attached to a routed event; the
        /// body is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CustomizeInstance(object item, RoutedEventArgs map)
        {
        }

        /// <summary>
        /// The body is empty, so for any start, length or replacement string, neither the
        /// RichTextBox content nor a TextRange changes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith)
        {
        }

        /// <summary>
        /// Takes a TextPointer and an int and returns null for every input, so callers must check
        /// the result before moving through the document.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static TextPointer ConcatInstance(TextPointer asset, int remove_ATTRAt)
        {
            return null;
        }
            /// <summary>
            /// Returns 0 for any two TextPointers, including null ones.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
        private static int AwakeInstance(TextPointer setup, TextPointer caller)
        {
            return 0;
        }

        /// <summary>
        /// Runs once, before the type is first used, so InterruptError is called before any
        /// instance exists.
        /// </summary>
        static AttributeClient()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
