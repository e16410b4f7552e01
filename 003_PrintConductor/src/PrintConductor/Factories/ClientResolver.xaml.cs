/*
 * Code-behind for a WPF window built around a RefCollectionFactory supplied by the caller, with a
 * public string Header property. The constructor stores the factory first and only then loads the
 * markup. A static constructor calls IssuerHelperRecord.RunProperty once before the first instance
 * is created.
 */
using System;
using System.Windows;

namespace PrintConductor.Factories
{
    /// <summary>
    /// Interaktionslogik für ClientResolver.xaml
    /// </summary>
    public partial class ClientResolver : Window 
    {
        /// <summary>
        /// Set from the constructor argument; the field is not readonly, so it can be replaced
        /// later.
        /// </summary>
        private RefCollectionFactory m_ItemResolver = null;
        private String _InfoResolver = String.Empty;

        public String Header
        {
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// The factory is stored before InitializeComponent so that any handler fired while the
        /// markup loads already sees the field set. A null argument is stored as it is.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ClientResolver(RefCollectionFactory factory) 
        {
            this.m_ItemResolver = factory;
            this.InitializeComponent();            
        }

        /// <summary>
        /// Its signature matches RoutedEventHandler.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void OrderSerializer(object last, System.Windows.RoutedEventArgs second)
        {
        }

        /// <summary>
        /// This runs at most once, before the first ClientResolver is constructed.
        /// </summary>
        static ClientResolver()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
