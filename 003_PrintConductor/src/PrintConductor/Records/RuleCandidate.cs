/*
 * A modal Yes / No / Ignore dialog shown over the application's main window. TestError dims and
 * blurs the main window and hides it from the taskbar, shows this window modally, then restores
 * all three. Each button handler stores its choice in m_Answer, sets the dialog result and closes
 * the window. Yes and Ignore both produce true, so a caller must read m_Answer to tell them apart.
 */
using System;
using System.Windows;

namespace PrintConductor.Records
{
    public partial class RuleCandidate : Window
    {
        global::PrintConductor.Common.Comparator m_Answer;
        public int _ProcCandidate;
        public TimeSpan accountCollection;

        bool m_Flag;

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public RuleCandidate()
        {
            this.InitializeComponent();
            // Starts at TimeSpan.MinValue rather than the default TimeSpan.Zero.
            this.accountCollection = global::System.TimeSpan.MinValue;
            this.m_Answer = PrintConductor.Common.Comparator.No;
        }

        static RuleCandidate()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void No_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Answer = PrintConductor.Common.Comparator.No;
            this.DialogResult = false;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public global::System.Nullable<bool> TestError()
        {
            // Saved first, so the main window's own taskbar setting comes back after the dialog,
            // whatever it was.
            bool mainShownInTaskbar = global::System.Windows.Application.Current.MainWindow.ShowInTaskbar;
            global::System.Windows.Application.Current.MainWindow.ShowInTaskbar = false;
            // Reset before showing, so closing with the window's close box leaves No, the same as
            // No_Click.
            this.m_Answer = PrintConductor.Common.Comparator.No;
            this.Owner = global::System.Windows.Application.Current.MainWindow;
            global::System.Windows.Application.Current.MainWindow.Opacity = 0.5;
            global::System.Windows.Application.Current.MainWindow.BitmapEffect = new global::System.Windows.Media.Effects.BlurBitmapEffect();
            this.ShowInTaskbar = false;
            // Blocks until a button handler or the user closes the dialog; the restore steps below
            // rely on that.
            this.ShowDialog();
            global::System.Windows.Application.Current.MainWindow.BitmapEffect = null;
            global::System.Windows.Application.Current.MainWindow.Opacity = 1;
            global::System.Windows.Application.Current.MainWindow.ShowInTaskbar = mainShownInTaskbar;
            // This is true after Yes_Click or Ignore_Click and false after No_Click; DialogResult
            // may be set in those handlers only because the window was shown with ShowDialog.
            return this.DialogResult;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Yes_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Answer = PrintConductor.Common.Comparator.Yes;
            this.DialogResult = true;
            this.Close();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Ignore_Click(object sender, global::System.Windows.RoutedEventArgs e)
        {
            this.m_Answer = PrintConductor.Common.Comparator.Ignore;
            this.DialogResult = true;
            this.Close();
        }

    }
}
