/*
 * Shows a trial-usage dialog that holds back its Continue button for a few seconds. On load it
 * hides the button named Close_btn and rounds the passed usage count down to hundreds, using 100
 * when that gives 0. It puts that figure into the message between link markers and starts a
 * one-second timer. Each tick counts down on the Continue label; when the count reaches zero the
 * timer stops, Continue is enabled and the close button reappears. Continue ends the dialog with
 * DialogResult true, Order opens an order link whose quantity comes from the same figure, and
 * closing stops the timer.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;

namespace PrintConductor
{
    public partial class SuspectCommercialUsingDialog : Window, INotifyPropertyChanged
    {
        #region Properties
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Fields

        int globalCounter;
        int globalCounterTemp;
        /// <summary>
        /// The ticks show 4, 3 and 2. The fourth tick writes 1 but replaces it at once with the
        /// plain label, so Continue is enabled after about four seconds.
        /// </summary>
        int counter = 4;
        string continueButtonContentText;
        DispatcherTimer continueButtonContentUpdateTimer = new DispatcherTimer();
        Button closeButton;
        #endregion

        #region Constructor

        public SuspectCommercialUsingDialog(int globalCounter)
        {
            this.globalCounter = globalCounter;

            ((App)Application.Current).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();

            Text0_txt.Text = string.Format(Utils.Localization.T._("You have used the application for free up to {0} times.", ""), 300);
        }

        #endregion

        #region Window load event handler

        private void Window_Loaded(object a, RoutedEventArgs b)
        {
            // The button is looked up by name in the visual tree. If it is not found it stays
            // null, and both later uses skip it.
            closeButton = Func.FindChild(this, (k) => { if(k is Button x) { return(x.Name == "Close_btn"); } return(false); }) as Button;
            if(closeButton != null)
            {
                closeButton.Visibility = Visibility.Collapsed;
            }

            continueButtonContentText = Utils.Localization.T._("Continue free", "");
            globalCounterTemp = RoundDownToHundreds(globalCounter);
            if(globalCounterTemp == 0)
            {
                globalCounterTemp = 100;
            }

            Text1_txt.Text = string.Format(Utils.Localization.T._("Please {0}order {1} more licenses{2} to continue trial usage and get {3} more print counts.", ""),
                                            "<" + Tags.A + ">", globalCounterTemp, globalCounterTemp, "</" + Tags.A + ">");
            // An empty property name tells bindings that every property may have changed.
            OnPropertyChanged("");

            // ActualWidth is only meaningful after layout, which is why this runs in Loaded. Order
            // spans the other two buttons plus a 10-unit gap.
            Order_btn.Width = Continue_btn.ActualWidth + Cancel_btn.ActualWidth + 10;

            continueButtonContentUpdateTimer.Tick += continueButtonContentUpdateTimer_Tick;
            continueButtonContentUpdateTimer.Interval = new TimeSpan(0, 0, 1);
            continueButtonContentUpdateTimer.Start();
        }
        private void continueButtonContentUpdateTimer_Tick(object a, EventArgs b)
        {
            Continue_btn.Content = continueButtonContentText + string.Format(" ({0})", counter--);
            if(counter == 0)
            {
                continueButtonContentUpdateTimer.Stop();

                Continue_btn.Content = continueButtonContentText;
                Continue_btn.IsEnabled = true;

                if(closeButton != null)
                {
                    closeButton.Visibility = Visibility.Visible;
                }
            }
        }

        #endregion

        #region Buttons event handlers

        private void Continue_btn_Click(object a, RoutedEventArgs b)
        {
            DialogResult = true;
            Close();
        }

        #endregion

        #region Hyperlink event handlers

        private void Order_btn_Click(object a, RoutedEventArgs b)
        {
            // For example, 700 gives 5, and 100 gives -1, which becomes 1; the result is capped at
            // 99.
            int quantity = (globalCounterTemp - 200) / 100;
            if(quantity < 0) { quantity = 1; }
            else if(quantity > 99) { quantity = 99; }
            Process.Start(((App)Application.Current).GetOrderLink("TRIAL-PRINTS-DIALOG-BUTTON-TEXT", string.Format("&Quantity={0}", quantity)));
        }

        #endregion

        #region Average methods

        protected virtual void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        private void Window_Closing(object a, CancelEventArgs b)
        {
            continueButtonContentUpdateTimer.Stop();
        }
        #endregion

        #region Static methods

        /// <summary>
        /// Integer division truncates, so 357 becomes 300 and 99 becomes 0.
        /// </summary>
        internal static int RoundDownToHundreds(int f) { return(f / 100 * 100); }

        #endregion
    }
}
