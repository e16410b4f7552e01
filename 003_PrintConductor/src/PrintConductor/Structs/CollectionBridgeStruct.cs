/*
 * A SetterProducerImporter that keeps one TextBox field, with a read-only Text property, two
 * int-returning methods, three void methods and a replace over a start, length and replacement
 * string. The constructor body is empty, so the TextBox field stays null, and each member returns
 * null or 0, or does nothing.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using PrintConductor.Importers;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;

namespace PrintConductor.Structs
{
    public class CollectionBridgeStruct : SetterProducerImporter
    {
        private TextBox strategyClient;


        [MethodImpl(MethodImplOptions.NoInlining)]
        public CollectionBridgeStruct(TextBox value)
        {
        }

        public string Text
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
        }

        /// <summary>
        /// This method and SelectRef both return 0 for every call.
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
        public void PublishRef(int indexOf_config, int pred)
        {
        }

        /// <summary>
        /// The body is empty, so no start, length or replacement string changes the TextBox text.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith)
        {
        }

        /// <summary>
        /// Runs once before the type is first used, calling InterruptError before any instance
        /// exists.
        /// </summary>
        static CollectionBridgeStruct()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
