/*
 * Dialog with a side panel Right_pnl and a popup Popup_pop. ValidateCandidate shows both.
 * IncludeCandidate hides both and closes the window with DialogResult false. ResetCandidate closes
 * through ForgotCandidate, whose return value decides the DialogResult.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using TaskProcessor.Communicator;
using System.Windows.Interop;
using Utils.Extensions;
using System.Windows.Threading;
using System.Printing;
using System.Windows.Documents.Serialization;
using System.Windows.Controls.Primitives;
using PrintConductor;
using PrintConductor.Readers;



namespace Utils.Bridges
{
	public partial class ObserverResolver : Window
	{
		private PrintConductor.Readers.Info _MappingResolver;
		private System.Windows.Controls.WebBrowser WebBrowser;
		private string instanceResolver;

		private string AssetCandidate()
		{
			return instanceResolver;
		}
		private string _ReaderResolver;

		public ObserverResolver()
		{
			this._MappingResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;
			this.InitializeComponent();
		}
		/// <summary>
		/// Given true, it returns false and leaves the popup and the panel as they are. Given
		/// false, it hides both, calls PopOut(false) and returns true. ResetCandidate inverts this
		/// result.
		/// </summary>
		public bool ForgotCandidate(bool isconfig)
		{
			if (isconfig)
			{
				return false;
			}
			else
			{
				Popup_pop.IsOpen = false;
				Right_pnl.Visibility = Visibility.Collapsed;


				this.PopOut(false);
			}
			return true;
		}
		void ResetCandidate(object sender, RoutedEventArgs e)
		{
			// Ok yields DialogResult true, and any other sender yields
			// false.
			this.DialogResult = !ForgotCandidate(sender == Ok_btn);
			
			this.Close();
		}

		private void IncludeCandidate(object sender, RoutedEventArgs e)
		{
			// The popup and the panel are hidden before the window closes.
			Popup_pop.IsOpen = false;
			Right_pnl.Visibility = Visibility.Collapsed;
			this.DialogResult = false;
			Close();
		}

		private void ValidateCandidate(object sender, RoutedEventArgs e)
		{
			Right_pnl.Visibility = Visibility.Visible;
			Popup_pop.IsOpen = true;
		}

		private void InsertCandidate()
		{
		}

		private RC FlushCandidate(string item, string cfg)
		{
			return null;
		}
	}
}
