/*
 * Holds a WPF RichTextBox and a TextRange that spans its whole FlowDocument, and exposes text,
 * count and edit members for the ErrorAdvisorRole it takes part in. As written, those members
 * return null or 0 or leave the box unchanged. The static constructor runs the shared watcher
 * setup once, before the type is first used.
 */
using System;
using System.Windows;
using PrintConductor.Rules;
using System.Windows.Controls;
using System.Windows.Documents;
using PrintConductor.Roles;

namespace PrintConductor.Adapter
{
    public class ProducerReaderAdapter : ErrorAdvisorRole
    {
        private readonly RichTextBox m_ProccesorStatus;
        /// <summary>
        /// Built once in the constructor, so it stays bound to the FlowDocument the box held at
        /// that moment; assigning a new Document to the box later leaves this range pointing into
        /// the old one.
        /// </summary>
        private readonly TextRange _IdentifierStatus;

        /// <summary>
        /// NoInlining keeps each member a real call that the JIT will not fold into its caller.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ProducerReaderAdapter(RichTextBox task)
        {
            // The box must be non-null, because the next line reads its Document at once and would
            // throw a NullReferenceException otherwise.
            this.m_ProccesorStatus = task;
            this._IdentifierStatus = new TextRange(this.m_ProccesorStatus.Document.ContentStart, this.m_ProccesorStatus.Document.ContentEnd);
        }

        /// <summary>
        /// Returns null, not an empty string, so a caller needs a null check before using the
        /// value.
        /// </summary>
        public string Text
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return null; }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int PublishConsumer()
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int RunConsumer()
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void PrepareConsumer()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void InterruptConsumer()
        {
        }

        /// <summary>
        /// Both arguments are ignored and the box is not changed.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void CollectConsumer(int offset_info, int ID_pol)
        {
        }

        /// <summary>
        /// Has the (object, RoutedEventArgs) shape of a WPF routed-event handler; nothing here
        /// subscribes it to an event.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void QueryDic(Object task, RoutedEventArgs b)
        {
        }

        /// <summary>
        /// No text is removed or inserted, whatever the start, length and ReplaceWith values are.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, String ReplaceWith)
        {
        }

        /// <summary>
        /// Runs once per AppDomain, before the first instance or static member is used, calling
        /// PrepareWatcher and then DeleteWatcher. An exception here surfaces as a
        /// TypeInitializationException and leaves the type unusable from then on.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static ProducerReaderAdapter()
        {
            Common.RepositoryConfiguration.PrepareWatcher();
            Common.RepositoryConfiguration.DeleteWatcher();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static TextPointer RevertDic(TextPointer config, Int32 cust_high)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static Int32 DefineRef(TextPointer asset, TextPointer cfg)
        {
            return 0;
        }
    }
}
