/*
 * Defines a WPF window that keeps two Utils.IniFile instances, a ParameterProducerStrategy and an
 * InterpreterMerchantProperty. It also holds an AbortableBackgroundWorker, and PrintStruct has the
 * shape of that worker's DoWork handler. Three methods take an IniFile by readonly reference and
 * are declared to return a PropertyItemList. Helpers take a ComboBox with an integer, a
 * CollationMode or a string, and ResetStruct has the Window.Closing signature. Nested classes
 * carry a tuple list with a HelperId set, a back-reference to the window with an IniFile and a
 * FileType-to-HelperId map, and a shared instance with a string-to-string Func.
 */
using PrintConductor.Composer;
using PrintConductor.Properties;
using PrintConductor.Serialization;
using PrintConductor.Strategies;
using Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor.Shared
{
    /// <summary>
    /// Accepts configuration.
    /// </summary>
    public partial class Reg : Window, INotifyPropertyChanged
    {
        private InterpreterMerchantProperty _Worker;
        private ParameterProducerStrategy _Database;
        /// <summary>
        /// Two separate IniFile references are stored here. VisitStruct and the three
        /// readonly-reference methods take an IniFile argument instead of naming either field.
        /// </summary>
        private Utils.IniFile m_Map;
        private Utils.IniFile _Tokenizer;
        /// <summary>
        /// PrintStruct has the (object, DoWorkEventArgs) shape of this worker's DoWork event.
        /// DoWork runs off the UI thread, so work done there must go through the window's
        /// Dispatcher to reach controls.
        /// </summary>
        private Utils.AbortableBackgroundWorker m_Interceptor;
        private PropertyChangedEventHandler propertyChanged;

        static Reg()
        {
            BroadcasterStruct.InterruptError();
        }

        /// <summary>
        /// The in modifier passes the argument by readonly reference, so the method cannot reassign
        /// the caller's variable. The method returns null for any input, so anything that uses the
        /// result must allow null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private Utils.Controls.PropertyItemList EnableStruct(in Utils.IniFile from)
        {
            return null;
        }

        /// <summary>
        /// Has the same readonly-reference parameter as EnableStruct and also returns null for any
        /// input.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private Utils.Controls.PropertyItemList CollectStruct(in Utils.IniFile _from)
        {
            return null;
        }

        /// <summary>
        /// Has the same in parameter shape and also returns null. A caller that merges the three
        /// results gets only nulls.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private Utils.Controls.PropertyItemList MapStruct(in Utils.IniFile from)
        {
            return null;
        }

        /// <summary>
        /// Because these accessors have empty bodies, subscribing stores no handler, and
        /// propertyChanged is not touched here.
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
        protected virtual void OnPropertyChanged(string key)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Reg()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ComputeStruct(object config, RoutedEventArgs ivk)
        {
        }

        #region Thread Functions
        /// <summary>
        /// In DoWork, a value set on DoWorkEventArgs.Result is handed to RunWorkerCompleted.
        /// Setting Cancel marks the run as cancelled in the completion arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PrintStruct(object def, DoWorkEventArgs pol)
        {
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CreateStruct()
        {
        }

        /// <summary>
        /// Has the Window.Closing signature. Setting col.Cancel to true in that event keeps the
        /// window open.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ResetStruct(object param, CancelEventArgs col)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ForgotStruct()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void VisitStruct(Utils.IniFile v)
        {
        }

        #region Event Handlers
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CloneStruct(object value, RoutedEventArgs cust)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RateStruct(ComboBox v, TextBlock second, int servend, bool includecont2)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PostStruct(ComboBox ident, CollationMode vis)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void WriteStruct(ComboBox task, string col)
        {
        }

        /// <summary>
        /// SelectionChangedEventArgs carries AddedItems and RemovedItems for the selector that
        /// raised it. For a single-select ComboBox, each of these holds at most one item.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ReadStruct(object instance, SelectionChangedEventArgs cust)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void LoginStruct(object instance, RoutedEventArgs ivk)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ListStruct()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SelectStruct(int indexOf_value)
        {
        }

        /// <summary>
        /// Returns 0 for any TabItem, including null, because def is not read.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private int InterruptStruct(TabItem def)
        {
            return 0;
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CalculateStruct()
        {
        }

        #region Nested Classes
        /// <summary>
        /// Holds a list of string pairs and a set of HelperId values. The HashSet keeps each
        /// HelperId only once, so adding a duplicate leaves the set unchanged.
        /// </summary>
        private sealed class ProducerExceptionRecord
        {
            public List<Tuple<string, string>> _ConfigProxy;

            public HashSet<HelperId> composerProxy;

            static ProducerExceptionRecord()
            {
                BroadcasterStruct.InterruptError();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ProducerExceptionRecord()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void LogoutError(Tuple<string, string, string> x)
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void ManageError(HelperId x)
            {
            }
        };

        /// <summary>
        /// Links back to its owning Reg window and also holds an IniFile and a map from FileType to
        /// HelperId. The Dictionary keeps one HelperId per FileType: setting an existing key
        /// through the indexer replaces its value, while Add with that key throws.
        /// </summary>
        private sealed class ListenerProxy
        {
            public Reg _ReaderProxy;

            public IniFile _DecoratorProxy;

            public Dictionary<FileType, HelperId> _ObjectProxy;

            static ListenerProxy()
            {
                BroadcasterStruct.InterruptError();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ListenerProxy()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void SortError(string name)
            {
            }
        };

        [Serializable]
        private sealed class ReaderValStub
        {
            /// <summary>
            /// This single instance is built in the type initializer after InterruptError,
            /// RateError and ChangeTests have run.
            /// </summary>
            public static readonly Reg.ReaderValStub regProxy;
            public static Func<string, string> m_WorkerProxy;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static ReaderValStub()
            {
                BroadcasterStruct.InterruptError();
                BroadcasterStruct.RateError();
                FieldStruct.ChangeTests();
                regProxy = new Reg.ReaderValStub();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ReaderValStub()
            {
            }

            /// <summary>
            /// Returns null for any string, because x is not read. Its signature matches the
            /// Func&lt;string, string&gt; type of m_WorkerProxy.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string ConnectError(string x)
            {
                return null;
            }
        };
        #endregion
    }
}
