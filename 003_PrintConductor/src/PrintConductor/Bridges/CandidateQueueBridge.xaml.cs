/*
 * A WPF window implementing INotifyPropertyChanged and IComponentConnector. Its constructor stores
 * an int, creates a DispatcherTimer, and queues PushWrapper on the window's dispatcher so that it
 * runs after construction finishes. The static constructor makes three licensing and setup calls
 * in a fixed order and then sets a shared field. The nested class repeats the same three calls.
 * The handler methods, InitializeComponent and Connect have empty bodies, so nothing in this class
 * loads XAML content or wires up the named controls.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Threading;
using PrintConductor.Common;

namespace PrintConductor.Bridges
{
    /// <summary>
    /// Deriving from Window means instances must be created on a thread that owns a WPF Dispatcher,
    /// because the constructor calls this.Dispatcher.
    /// </summary>
    public class CandidateQueueBridge : Window, INotifyPropertyChanged, IComponentConnector
    {
        /// <summary>
        /// Holds the constructor argument; nothing else in this class reads it.
        /// </summary>
        private int _EventCandidate;
        /// <summary>
        /// Static, so every instance sees the same value; the type initializer sets it to 3 before
        /// any instance exists.
        /// </summary>
        private static int setterCandidate;
        private int _RoleCandidate;
        private int descriptorCandidate;
        private string m_FacadeCandidate;
        /// <summary>
        /// The constructor creates this timer, but nothing here sets an interval, attaches a Tick
        /// handler or starts it.
        /// </summary>
        private System.Windows.Threading.DispatcherTimer m_ComparatorCandidate;
        private Button m_RepositoryCandidate;
        /// <summary>
        /// Connect is empty, so nothing in this class assigns these control fields, and they stay
        /// null here.
        /// </summary>
        internal System.Windows.Controls.TextBlock Text0_txt;
        internal System.Windows.Controls.TextBlock Text1_txt;
        internal System.Windows.Controls.Button Order_btn;
        internal System.Windows.Controls.Button Continue_btn;
        internal System.Windows.Controls.Button Cancel_btn;
        private bool composerCandidate;

        /// <summary>
        /// OnPropertyChanged has an empty body, so this event is never raised from this class.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string setup) { }

        public CandidateQueueBridge(int task)
        {
            // InitializeComponent runs before any field is set, but it does nothing, so the order
            // has no effect here.
            InitializeComponent();
            _EventCandidate = task;

            m_ComparatorCandidate = new DispatcherTimer();
            // BeginInvoke only queues the call, so PushWrapper runs once the dispatcher reaches it
            // after the constructor returns; it receives null sender and args.
            this.Dispatcher.BeginInvoke(new Action(() => PushWrapper(null, null)));
        }

        /// <summary>
        /// These signatures fit routed events (Click), a plain EventArgs event (such as a timer
        /// Tick) and a CancelEventArgs event (such as Closing); all of them ignore their arguments.
        /// </summary>
        private void PushWrapper(object reference, RoutedEventArgs cfg) { }
        private void AddWrapper(object asset, EventArgs map) { }
        private void GetWrapper(object instance, RoutedEventArgs caller) { }
        private void DefineWrapper(object item, RoutedEventArgs counter) { }
        private void CalcWrapper(object key, System.ComponentModel.CancelEventArgs col) { }

        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int config_Z, object ivk)
        {
        }
        
        /// <summary>
        /// Runs once per AppDomain, before the first instance or static member use; the two license
        /// calls run before AddGlobal, and the field is set last.
        /// </summary>
        static CandidateQueueBridge()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
            PrintConductor.Licensing.StubCandidateLicense.FlushStrategy();
            PrintConductor.Common.FactoryMethod.AddGlobal();
            setterCandidate = 3;
        }

        /// <summary>
        /// Returns 0 whatever value is passed in.
        /// </summary>
        internal static int RunWrapper(int end_res)
        {
            return 0;
        }

        /// <summary>
        /// Private singleton holder: the static constructor makes the same three calls, then
        /// creates the single _ModelQueue instance.
        /// </summary>
        [System.Serializable]
        private sealed class RequestCollectionMock
        {
            public static readonly CandidateQueueBridge.RequestCollectionMock _ModelQueue;
            /// <summary>
            /// Stays null until some code inside CandidateQueueBridge assigns it.
            /// </summary>
            public static Func<DependencyObject, bool> _ConnectionQueue;

            static RequestCollectionMock()
            {
            	PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
            	PrintConductor.Licensing.StubCandidateLicense.FlushStrategy();
            	PrintConductor.Common.FactoryMethod.AddGlobal();
                _ModelQueue = new CandidateQueueBridge.RequestCollectionMock();
            }

            public RequestCollectionMock() { }
            /// <summary>
            /// Returns true for any argument, including null.
            /// </summary>
            internal bool OrderSystem(DependencyObject chld)
            {
                return true;
            }
        }        
    }
}
