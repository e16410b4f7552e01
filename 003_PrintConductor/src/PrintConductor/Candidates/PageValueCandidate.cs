/*
 * A modal WPF dialog that records the user's choice in m_Answer and returns it to the caller as a
 * dialog result. LoginError opens it over the application's main window. Until the dialog closes,
 * that window is dimmed, blurred and hidden from the taskbar, and all three are restored
 * afterwards. A check box gates the report path: while it is checked, SendReport_btn and EMail_edt
 * are enabled. SendReport_Click ends the dialog with true and Ignore, and Cancel_Click ends it
 * with false and No.
 */
using System.Windows;

namespace PrintConductor.Candidates
{
    public partial class PageValueCandidate : Window
    {
        /// <summary>
        /// Holds the choice made by the last button press. The constructor resets it to No and
        /// LoginError resets it again, so a dialog closed with the window's close box reads No.
        /// </summary>
        global::PrintConductor.Common.Comparator m_Answer;

        bool m_Flag;
        public int m_MethodCollection;
        public int m_WrapperCollection;

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PageValueCandidate()
        {
            this.InitializeComponent();
            // Both public counters start at -1 rather than at the int default of 0.
            this.m_MethodCollection = -1;
            this.m_WrapperCollection = -1;
            this.m_Answer = PrintConductor.Common.Comparator.No;
        }

        static PageValueCandidate()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Cancel_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Answer = PrintConductor.Common.Comparator.No;
            // DialogResult may be set only while the window was opened with ShowDialog, as
            // LoginError does; WPF throws InvalidOperationException otherwise.
            this.DialogResult = false;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public global::System.Nullable<bool> LoginError()
        {
            // The main window's taskbar flag is saved first, so it returns to its earlier value
            // after the dialog instead of being forced to true.
            bool mainShowInTaskbar = global::System.Windows.Application.Current.MainWindow.ShowInTaskbar;
            global::System.Windows.Application.Current.MainWindow.ShowInTaskbar = false;
            this.m_Answer = PrintConductor.Common.Comparator.No;
            // Owning the dialog by the main window keeps it above that window while it is modal.
            this.Owner = global::System.Windows.Application.Current.MainWindow;
            global::System.Windows.Application.Current.MainWindow.Opacity = 0.5;
            global::System.Windows.Application.Current.MainWindow.BitmapEffect = new global::System.Windows.Media.Effects.BlurBitmapEffect();

            this.ShowInTaskbar = false;
            // ShowDialog blocks here until a button handler or the user closes the window; the
            // restore steps below rely on that order.
            this.ShowDialog();

            global::System.Windows.Application.Current.MainWindow.BitmapEffect = null;
            global::System.Windows.Application.Current.MainWindow.Opacity = 1;
            global::System.Windows.Application.Current.MainWindow.ShowInTaskbar = mainShowInTaskbar;

            // This is true after SendReport_Click and false after Cancel_Click.
            return this.DialogResult;
        }
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void EMail_TextChanged(object sender, global::System.Windows.Controls.TextChangedEventArgs e)
        {
            // Each text change pushes keyboard focus back into the e-mail box.
            global::System.Windows.Input.Keyboard.Focus(this.EMail_edt);
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void RemovePrintedItems_Checked(object sender, global::System.Windows.RoutedEventArgs e)
        {
            // Checking enables sending: the button gets a vertical (90 degree) gradient between
            // the two given colours, and the e-mail box takes focus so typing can start at once.
            this.SendReport_btn.Background = new global::System.Windows.Media.LinearGradientBrush(global::System.Windows.Media.Color.FromArgb(255, 97, 185, 121), global::System.Windows.Media.Color.FromArgb(255, 20, 108, 56), 90.0);
            this.SendReport_btn.IsEnabled = true;
            this.EMail_edt.IsEnabled = true;
            this.EMail_edt.Focus();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void RemovePrintedItems_Unchecked(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.SendReport_btn.Background = new global::System.Windows.Media.LinearGradientBrush(global::System.Windows.Media.Color.FromArgb(255, 209, 183, 158), global::System.Windows.Media.Color.FromArgb(255, 125, 89, 44), 90.0);
            // Unchecking reverses the Checked handler, so the button and the e-mail box follow the
            // check state.
            this.SendReport_btn.IsEnabled = false;
            this.EMail_edt.IsEnabled = false;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SendReport_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            // A sent report records Ignore, not Yes, while the caller sees true as the dialog
            // result.
            this.m_Answer = PrintConductor.Common.Comparator.Ignore;
            this.DialogResult = true;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private Utils.RC Validate(string first, string second)
        {
            return null;
        }
    }
}
