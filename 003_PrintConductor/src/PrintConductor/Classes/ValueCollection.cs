/*
 * A modal WPF confirmation window with OK and Cancel buttons. EnableError shows it over the main
 * window, which is dimmed and blurred until the dialog closes. Ok_Click and Cancel_Click set
 * m_Result and the dialog result, and ClearLog_Click empties LogViewer.LogList. The static
 * s_Result is shared by every instance: each constructor call resets it to false, and InsertError
 * copies it into the instance flag.
 */
using System.Windows;

namespace PrintConductor.Classes
{
    public partial class ValueCollection : Window
    {
        static bool s_Result;

        bool m_Result;

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ValueCollection(string text)
        {
            this.InitializeComponent();
            // The text argument is not read. This assignment affects all instances, because
            // s_Result is static.
            s_Result = false;
        }

        static ValueCollection()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public global::System.Nullable<bool> EnableError(string param)
        {
            this.Owner = global::System.Windows.Application.Current.MainWindow;

            global::System.Windows.Application.Current.MainWindow.Opacity = 0.5;
            global::System.Windows.Application.Current.MainWindow.BitmapEffect = new global::System.Windows.Media.Effects.BlurBitmapEffect();
            this.ShowInTaskbar = false;

            // Blocks until the window closes; only then are the main window's opacity and effect
            // put back.
            this.ShowDialog();

            global::System.Windows.Application.Current.MainWindow.BitmapEffect = null;
            global::System.Windows.Application.Current.MainWindow.Opacity = 1;

            return this.DialogResult;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void InsertError(string last)
        {
            // Replaces whatever Ok_Click or Cancel_Click stored with the shared static flag.
            this.m_Result = ValueCollection.s_Result;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Cancel_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Result = false;
            this.DialogResult = false;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Ok_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Result = true;
            // DialogResult can be set here only because EnableError opened the window through
            // ShowDialog.
            this.DialogResult = true;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ClearLog_Click(object sender, global::System.EventArgs e)
        {
            LogViewer.LogList.Clear();
        }

    }
}
