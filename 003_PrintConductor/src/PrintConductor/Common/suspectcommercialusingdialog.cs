/*
 * Warns a trial user who has printed many documents and keeps the Continue button behind a
 * per-second countdown that grows each time the dialog loads. The constructor fills the texts with
 * the print count rounded down to hundreds. Window_Loaded hides the title-bar close button, sizes
 * the order button and starts the timer. Each tick counts down until Continue and the close button
 * come back. The order button passes a string built from the rounded count to ShellExecute.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using PrintConductor.Visitors;
using Utils;
using Utils.Localization;
using Utils.Styles;
using System.Windows.Threading;
using PrintConductor.Properties;

namespace PrintConductor.Common
{
	/// <summary>
	/// Interaction logic for SuspectCommercialUsingDialog.xaml
	/// </summary>
	public partial class SuspectCommercialUsingDialog : Window, System.ComponentModel.INotifyPropertyChanged
	{
		private int m_ReplacementCounterContinueSeconds;
		/// <summary>
		/// Static, so it outlives each dialog: every load raises it by one before the countdown
		/// starts.
		/// </summary>
		private static int m_ReplacementInitialCountdownSeconds = 3;
		private int m_PreviousLimitForMessage;
		private int m_LastGivenOrder;
		private string m_ContinueButtonText;
		private Button CloseButton;
		DispatcherTimer dt = new DispatcherTimer();
		
		/// <summary>
		/// Integer division drops the last two digits, for example 357 gives 300 and 99 gives 0.
		/// </summary>
		internal static int GetMaxCountLimit(int previous_info_XXX)
		{
			return (previous_info_XXX / 100 * 100);
		}
		
		public SuspectCommercialUsingDialog(int previous_info)
		{
			this.m_PreviousLimitForMessage = previous_info;
			if (OSVersionInfo.VersionNumber >= OSVersionInfo.Version.Windows8_1)
				(Application.Current as RequestModelVisitor).CancelUtils(this,
					Utils.Styles.WindowChrome_Style.WindowKind.WithCustomToolTipWindowKind);
			InitializeComponent();
			this.Text0_txt.Text = string.Format(T._("You've printed more than {0} documents!"), 
							300);
			this.m_ContinueButtonText = string.Format(T._("Let me print {0} more files"), 
							10);
			this.Continue_btn.Content = this.m_ContinueButtonText;
			this.m_LastGivenOrder = GetMaxCountLimit(previous_info);
			// A count below 100 rounds to 0, so 100 is shown instead.
			if (this.m_LastGivenOrder == 0)
				this.m_LastGivenOrder = 100;
			this.Text1_txt.Text = string.Format(
					T._("{0} helped you print more than {1} documents since you installed it. In most cases {2} printed documents look as if the program is being used on a regular basis!\n\nPlease note that the trial version of {3} may be used for testing and evaluation only. Please consider buying a license!"),
					"Print Conductor", this.m_LastGivenOrder, this.m_LastGivenOrder, "Print Conductor");
		}
		
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Searches the window's children for a button named "CloseButton" and keeps it hidden
			// until the countdown ends.
			CloseButton = Func.FindChild(this, (child) => { return ((child as Button)?.Name == "CloseButton"); }) as Button;
			if (CloseButton != null)
				CloseButton.Visibility = Visibility.Collapsed;
			// An empty property name tells WPF bindings that every property changed.
			OnPropertyChanged("");
			this.Order_btn.Width = this.Continue_btn.ActualWidth + this.Cancel_btn.ActualWidth + 10.0;
			// The first load raises the static 3 to 4, and the fifth load gives 8. The clamp keeps
			// the countdown within 4 to 15 seconds even though the static keeps growing.
			this.m_ReplacementCounterContinueSeconds = SuspectCommercialUsingDialog.m_ReplacementInitialCountdownSeconds = 
					SuspectCommercialUsingDialog.m_ReplacementInitialCountdownSeconds + 1;
			this.m_ReplacementCounterContinueSeconds = this.m_ReplacementCounterContinueSeconds.
					Clamp(4, 15);
			dt.Tick += new EventHandler(XXX_dt_Tick);
			dt.Interval = TimeSpan.FromSeconds(1);
			dt.Start();
		}
		
		void XXX_dt_Tick(object sender, EventArgs e)
		{
			// Shows the current value and then decrements it, so a start of 4 shows (4), (3), (2)
			// and (1) before the zero check ends the countdown.
			this.Continue_btn.Content = this.m_ContinueButtonText + 
				string.Format(" ({0})", this.m_ReplacementCounterContinueSeconds--);
			if (this.m_ReplacementCounterContinueSeconds == 0)
			{
				this.dt.Stop();
				this.Continue_btn.Content = this.m_ContinueButtonText;
				this.Continue_btn.IsEnabled = true;
				if (CloseButton != null)
					CloseButton.Visibility = Visibility.Visible;
			}
		}
		
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged = null;
		protected virtual void OnPropertyChanged(string propertyName)
		{
			if (PropertyChanged != null)
				PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
		}
		
		private void Order_btn_Click(object sender, RoutedEventArgs e)
		{
			// The field itself is overwritten. For 500: 500 - 200 = 300, and 300 / 100 = 3, giving
			// "limits_order_03". For 100 the result is -1, so it becomes 1.
			this.m_LastGivenOrder -= 200;
			this.m_LastGivenOrder /= 100;
			if (this.m_LastGivenOrder < 0)
				this.m_LastGivenOrder = 1;
			else if (this.m_LastGivenOrder > 99)
				this.m_LastGivenOrder = 99;
			Win32.ShellExecute((Application.Current as RequestModelVisitor).IncludeProperty("commercial-suspect", "limits_order_" +
					string.Format("{0:D2}", this.m_LastGivenOrder)));
		}
		
		private void Continue_btn_Click(object sender, RoutedEventArgs e)
		{
			DialogResult = true;
			Close();
		}
		
		private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Stops the timer so no tick updates the buttons after the window closes.
			dt.Stop();
		}
	}
}
