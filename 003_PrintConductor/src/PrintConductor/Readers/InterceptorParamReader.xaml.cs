/*
 * Code-behind for a WPF window that can act as a wizard page through PolicyResolver or be shown as
 * a modal dialog through RegisterSerializer. The constructor loads the markup. RegisterSerializer
 * blocks in ShowDialog until the window closes; if ShowDialog throws, it catches the exception,
 * sets DialogResult to true and returns it. A static constructor calls
 * IssuerHelperRecord.RunProperty once before first use.
 */
using System.Windows;
using PrintConductor.Exporters;

namespace PrintConductor.Readers
{
    /// <summary>
    /// Interaktionslogik für InterceptorParamReader.xaml
    /// </summary>
    public partial class InterceptorParamReader : Window, PrintConductor.Exporters.PolicyResolver 
    {
        /// <summary>
        /// Being readonly, this can be assigned only in an initializer or a constructor of this
        /// class.
        /// </summary>
        private readonly Info m_ValueResolver;
        /// <summary>
        /// This holds another PolicyResolver and can be reassigned after construction.
        /// </summary>
        private PrintConductor.Exporters.PolicyResolver m_SchemaResolver;

        /// <summary>
        /// Implements the PolicyResolver member; callers receive null and must check for it.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PrintConductor.Exporters.PolicyResolver ShowAsWizardPage()
        {
            return null;
        }

        /// <summary>
        /// InitializeComponent creates the window's named elements from its markup.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public InterceptorParamReader(Window last)
        {
            this.InitializeComponent();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void FlushSerializer(object param, System.Windows.RoutedEventArgs pol)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void AssetSerializer(object config, System.Windows.RoutedEventArgs ivk)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void StopSerializer(object last, System.Windows.RoutedEventArgs vis)
        {
        }

        /// <summary>
        /// RequestNavigateEventArgs carries the Uri of the hyperlink that raised RequestNavigate.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CollectSerializer(object asset, System.Windows.Navigation.RequestNavigateEventArgs b)
        {
        }

        /// <summary>
        /// ShowDialog blocks until the window closes and returns its DialogResult: true or false if
        /// the window set one, and false if it was closed without one, for example through the
        /// title-bar close button.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool? RegisterSerializer()
        {
            // The bare catch matches every exception type that ShowDialog throws, so none of them
            // reaches the caller directly.
            try
            {
                return base.ShowDialog();
            }
            catch
            {
                this.DialogResult = true;
            }
            // This line is reached only through the catch block, because the try block returns
            // directly, so it returns the value that was just set there.
            return this.DialogResult;
        }

        /// <summary>
        /// Returns true on every call and reads no input or state.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool UpdateSerializer()
        {
            return true;
        }

        /// <summary>
        /// TextChangedEventArgs is raised after each change to a text box's content, including
        /// changes made by code, so this handler also runs while the window fills in text.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void DeleteSerializer(object def, System.Windows.Controls.TextChangedEventArgs attr)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void NewSerializer(object first, System.Windows.RoutedEventArgs pol)
        {
        }

        /// <summary>
        /// This runs at most once, before the first InterceptorParamReader is constructed.
        /// </summary>
        static InterceptorParamReader()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
