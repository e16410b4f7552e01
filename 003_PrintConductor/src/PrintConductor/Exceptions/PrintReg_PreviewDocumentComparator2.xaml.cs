/*
 * Defines a WPF window class that implements INotifyPropertyChanged and keeps a timer, a button
 * reference, three integers and a string as its state. Its type initializer calls
 * BroadcasterStruct.InterruptError before any other member of the class runs. The event handlers
 * take the routed, plain and cancel argument shapes that WPF controls, timers and window closing
 * raise. A nested serializable class holds one shared instance and a predicate slot over
 * DependencyObject.
 */
using PrintConductor.Composer;
using PrintConductor.Serialization;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace PrintConductor.Exceptions
{
    public partial class ComparatorClientException : Window, INotifyPropertyChanged
    {
        private PropertyChangedEventHandler propertyChanged;
        private int _Prototype;
        private int setter;
        private int _Importer;
        private string m_Iterator;
        /// <summary>
        /// DispatcherTimer raises Tick on the dispatcher thread it belongs to. A handler with the
        /// (object, EventArgs) shape, such as CustomizeStruct, matches Tick, so it can touch window
        /// controls directly.
        /// </summary>
        private DispatcherTimer order;
        private Button m_Specification;

        /// <summary>
        /// The type initializer runs once, before the first instance is built or any static member
        /// is used. This means InterruptError always runs before the constructor.
        /// </summary>
        static ComparatorClientException()
        {
            BroadcasterStruct.InterruptError();
        }

        /// <summary>
        /// These custom accessors replace a field-like event. Because their bodies are empty,
        /// adding or removing a handler keeps no reference to it.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            add
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            remove
            {
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected virtual void OnPropertyChanged(string last)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ComparatorClientException(int task_High)
        {
        }

        #region Event Handlers
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PublishStruct(object reference, RoutedEventArgs cfg)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CustomizeStruct(object i, EventArgs ord)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ConcatStruct(object last, RoutedEventArgs connection)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AwakeStruct(object ident, RoutedEventArgs cfg)
        {
        }

        /// <summary>
        /// CancelEventArgs is the argument type of Window.Closing. Setting Cancel to true in that
        /// event keeps the window open.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RestartStruct(object asset, CancelEventArgs caller)
        {
        }
        #endregion

        /// <summary>
        /// Returns 0 for any argument, because insert_RESAt is not read.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int SearchStruct(int insert_RESAt)
        {
            return 0;
        }

        #region Nested Classes
        /// <summary>
        /// m_DatabaseProxy is created once, in the type initializer, after three setup calls.
        /// tokenizerProxy is a static slot that callers can fill and then reuse.
        /// </summary>
        [Serializable]
        private sealed class ProcessMerchantProperty
        {
            public static readonly ComparatorClientException.ProcessMerchantProperty m_DatabaseProxy;
            public static Func<DependencyObject, bool> tokenizerProxy;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static ProcessMerchantProperty()
            {
                BroadcasterStruct.InterruptError();
                BroadcasterStruct.RateError();
                FieldStruct.ChangeTests();
                m_DatabaseProxy = new ComparatorClientException.ProcessMerchantProperty();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ProcessMerchantProperty()
            {
            }

            /// <summary>
            /// Returns true for every DependencyObject, including null, because chld is not read.
            /// Its signature fits the Func&lt;DependencyObject, bool&gt; type of tokenizerProxy.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool FlushError(DependencyObject chld)
            {
                return true;
            }
        };
        #endregion
    }
}
