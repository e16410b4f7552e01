/*
 * Code-behind for a WPF window whose constructor takes a string and loads the window's markup
 * through InitializeComponent. Its handlers cover routed events, hyperlink navigation and mouse
 * buttons, and one method takes an Expressions.RequestResolver. As in the other windows here, a
 * static constructor calls IssuerHelperRecord.RunProperty once before the first instance is
 * created.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using PrintConductor.Readers;

namespace PrintConductor.Authentication
{
    /// <summary>
    /// Interaktionslogik für PropertyResolver.xaml
    /// </summary>
    public partial class PropertyResolver : Window 
    {
        /// <summary>
        /// Being readonly, this can be set only in an initializer or a constructor of this class,
        /// and the constructor here does not set it.
        /// </summary>
        private readonly Info m_InterpreterResolver;
        /// <summary>
        /// This field is readonly, initialized to null and not replaced by the constructor, so it
        /// holds null for the whole life of the window, and any code that reads it must allow for
        /// null.
        /// </summary>
        private readonly List<Expressions.RequestResolver> m_SystemResolver = null;
        /// <summary>
        /// This starts as String.Empty rather than null, and because the field is readonly it
        /// cannot be changed after construction.
        /// </summary>
        private readonly String producerResolver = String.Empty;

        /// <summary>
        /// InitializeComponent must run before any named element of the window is touched, because
        /// it is the call that creates those elements.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PropertyResolver(String first) 
        {
            this.InitializeComponent();       
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void AwakeSerializer(object config, System.Windows.RoutedEventArgs reg)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PatchSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void RemoveSerializer(object config, System.Windows.RoutedEventArgs second)
        {
        }

        /// <summary>
        /// RequestNavigateEventArgs is the argument type of Hyperlink.RequestNavigate; its Uri
        /// property gives the link target, and a hyperlink in a plain Window does not navigate on
        /// its own.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ConnectSerializer(object config, System.Windows.Navigation.RequestNavigateEventArgs selection)
        {
        }

        /// <summary>
        /// MouseButtonEventArgs reports which button changed and, through ClickCount, whether it
        /// was a single or a double click.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CountSerializer(object param, System.Windows.Input.MouseButtonEventArgs col)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void FindSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InvokeSerializer(Expressions.RequestResolver init)
        {
        }

        /// <summary>
        /// This runs at most once per application domain, before the first PropertyResolver is
        /// constructed.
        /// </summary>
        static PropertyResolver()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
