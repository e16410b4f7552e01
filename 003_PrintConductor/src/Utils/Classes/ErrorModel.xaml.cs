/*
 * WPF window class with three buttons, a timer field and property-change support, whose handlers
 * and helpers have empty bodies or fixed results. The static constructor calls ConnectImporter,
 * PopConnection and PatchMessage in that order and then sets m_ClassTag to 3. The nested
 * ParamContextDispatcher makes the same three calls before it creates its single shared instance.
 * Neither InitializeComponent nor Connect assigns the button fields.
 */
using System;
using System.Windows.Controls;
using Utils.Classes;

namespace Utils.Classes
{
    public class ErrorModelClass : System.Windows.Window, System.ComponentModel.INotifyPropertyChanged, System.Windows.Markup.IComponentConnector
    {
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        private static int m_ClassTag;
        private readonly int m_PoolTag;
        /// <summary>
        /// Does not raise PropertyChanged, so bound views get no change notice from this method.
        /// </summary>
        protected virtual void OnPropertyChanged(string v = null) { }

        static ErrorModelClass()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
            Utils.Consumers.TestThreadConsumer.PopConnection();
            PrintConductor.Specifications.MessageTokenizer.PatchMessage();
            // Set only after the three calls return; if any of them throws, the type initializer
            // fails and the class cannot be used.
            m_ClassTag = 3;
        }

        public ErrorModelClass(int task) { }

        private void DisableDic(object param, System.Windows.RoutedEventArgs cust) { }
        private void InvokeDic(object init, EventArgs selection) { }
        private void AwakeDic(object i, System.Windows.RoutedEventArgs result) { }

        private void DestroyDic(object param, System.Windows.RoutedEventArgs pred) { }

        private int adapterTag;
        private int instanceTag;
        private readonly string m_ItemTag;
        private readonly System.Windows.Threading.DispatcherTimer publisherTag;
        private Button composerTag;

        private void ValidateDic(object i, System.ComponentModel.CancelEventArgs pred) { }

        internal System.Windows.Controls.Button Order_btn; internal System.Windows.Controls.Button Continue_btn; internal System.Windows.Controls.Button Cancel_btn;
        /// <summary>
        /// Returns 0 for every input.
        /// </summary>
        internal static int ManageDic(int value) => 0;
        private bool m_DispatcherTag;

        public void InitializeComponent() { }

        void System.Windows.Markup.IComponentConnector.Connect(int param, object col) { }

        [Serializable]
        private sealed class ParamContextDispatcher
        {
            public static readonly ErrorModelClass.ParamContextDispatcher _PolicyProxy;
            public static Func<Button, bool> mappingProxy;

            static ParamContextDispatcher()
            {
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
                Utils.Consumers.TestThreadConsumer.PopConnection();
                PrintConductor.Specifications.MessageTokenizer.PatchMessage();
                // Created last, so the shared instance exists only if the three calls above
                // succeed.
                _PolicyProxy = new ParamContextDispatcher();
            }

            /// <summary>
            /// Accepts every button, null included.
            /// </summary>
            internal bool MapConnection(Button child) => true;
        }
    }
}
