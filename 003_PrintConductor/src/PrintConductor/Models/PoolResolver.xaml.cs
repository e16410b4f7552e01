/*
 * Code-behind for a WPF window that receives a RefCollectionFactory and exposes Header and Text as
 * string properties. After loading its markup, the constructor turns on the IsCFormatInHexadecimal
 * option of the RichText_edt control. Its handlers take routed and context-menu event arguments. A
 * static constructor calls IssuerHelperRecord.RunProperty once before the window type is first
 * used.
 */
using System;
using System.Windows;
using PrintConductor.Factories;

namespace PrintConductor.Models
{
    /// <summary>
    /// Interaktionslogik für PoolResolver.xaml
    /// </summary>
    public partial class PoolResolver : Window 
    {
        /// <summary>
        /// This is a zero-length array rather than null, and the field is readonly, so the
        /// reference cannot be replaced and iterating it yields no items.
        /// </summary>
        private readonly Tuple<String, Object>[] testsResolver = { };
        /// <summary>
        /// This is set once, from the constructor argument, and cannot be reassigned afterwards.
        /// </summary>
        private readonly RefCollectionFactory facadeResolver;
        /// <summary>
        /// This starts as String.Empty, not null.
        /// </summary>
        private String _RulesResolver = String.Empty;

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
        /// This starts as String.Empty, not null.
        /// </summary>
        private String parameterResolver = String.Empty;

        public String Text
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

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PoolResolver(RefCollectionFactory item) 
        {
            // The factory is stored before InitializeComponent, so the field is already set while
            // the markup loads.
            this.facadeResolver = item;
            this.InitializeComponent();
            // RichText_edt is created by InitializeComponent, so this line must come after that
            // call; before it, the field is null and this assignment would throw a
            // NullReferenceException.
            this.RichText_edt.IsCFormatInHexadecimal = true;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void DisableSerializer(object instance, System.Windows.RoutedEventArgs map)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void TestSerializer(object def, System.Windows.RoutedEventArgs pred)
        {
        }

        /// <summary>
        /// ContextMenuEventArgs comes with the ContextMenuOpening and ContextMenuClosing events;
        /// setting Handled during opening stops the menu from appearing.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ChangeSerializer(object first, System.Windows.Controls.ContextMenuEventArgs visitor)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InterruptSerializer(object info, System.Windows.RoutedEventArgs b)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InitSerializer(object value, System.Windows.RoutedEventArgs cfg)
        {
        }

        /// <summary>
        /// This runs at most once, before the first PoolResolver is constructed.
        /// </summary>
        static PoolResolver()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
