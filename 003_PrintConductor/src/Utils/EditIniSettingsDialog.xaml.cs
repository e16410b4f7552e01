/*
 * Hosts a settings editor in which the grid loads a property list once the window is up and
 * reloads a defaults list on reset. On OK, GetResultIni exports the grid into a new IniFile. If
 * loading throws, Failed is set and the window closes itself. ModalOk tells OK apart from closing,
 * so callers should check Failed and ModalOk before reading the result.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Utils
{
	public partial class EditIniSettingsDialog : Window
	{
		#region Variables

		/// <summary>
		/// Loaded into the grid after the window loads, while m_defPgData replaces the grid
		/// contents only on reset.
		/// </summary>
		private Controls.PropertyItemList m_pgData;
		private Controls.PropertyItemList m_defPgData;

		private bool m_ModalOk;
		private bool m_Failed;
		private String m_SupportLink;

		#endregion //Variables

		#region Properties

		public bool ModalOk
		{
			get { return m_ModalOk; }
			private set { m_ModalOk = value; }
		}

		public bool Failed
		{
			get { return m_Failed; }
			private set { m_Failed = value; }
		}

		/// <summary>
		/// Contact link for technical support.
		/// </summary>
		public String SupportLink
		{
			get { return m_SupportLink; }
			set { m_SupportLink = value; }
		}

		#endregion //Properties

		#region Constructor

		public EditIniSettingsDialog(Controls.PropertyItemList lst, Controls.PropertyItemList defIniSettings)
		{
			m_pgData = lst;
			m_defPgData = defIniSettings;
			// Fonts are set here only when this dialog is the application's main window.
			if (this == System.Windows.Application.Current.MainWindow)
			{
				this.FontSize = 12;
				this.FontFamily = new FontFamily("Segoe UI");
			}
			InitializeComponent();
		}
		#endregion //Constructor

		#region Public methods

		/// <summary>
		/// Reads whatever the grid currently holds, so call it after the dialog closes with ModalOk
		/// true.
		/// </summary>
		public IniFile GetResultIni()
		{
			IniFile ini = new IniFile();
			Pg_pg.ToIni(ini);
			return ini;
		}
		#endregion //Public methods

		#region Private methods

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Populate the items once the window has loaded, so invalid setting values can be caught and the dialog closed.
			this.Dispatcher.BeginInvoke(new Action(LoadData), System.Windows.Threading.DispatcherPriority.ContextIdle);
		}

		private void LoadData()
		{
			try
			{
				Pg_pg.FromList(m_pgData);
			}
			catch
			{
				// Closing is queued instead of done inside this callback, and the busy indicator
				// is hidden in every case.
				Failed = true;
				this.Dispatcher.BeginInvoke(new Action(Close), System.Windows.Threading.DispatcherPriority.ContextIdle);
			}
			finally
			{
				BusyIndicator_prg.Visibility = Visibility.Hidden;
			}
		}

		private void OK_btn_Click(object sender, RoutedEventArgs e)
		{
			// DialogResult can only be set on a window shown modally, so it is skipped for the
			// main window, while ModalOk carries the result either way.
			if (this != System.Windows.Application.Current.MainWindow)
				DialogResult = true;
			ModalOk = true;
			Close();
		}

		private void Cancel_btn_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
		{
			if (MessageBoxResult.Yes != MessageBox.Show(this, Localization.T._("This will revert everything below to the default values defined by the application makers. Proceed?", ""), Title, MessageBoxButton.YesNo, MessageBoxImage.Warning))
				return;
			Pg_pg.FromList(m_defPgData);
		}
 
		private void ContactSupport_btn_Click(object sender, RoutedEventArgs e)
		{
			if (!String.IsNullOrEmpty(SupportLink))
				System.Diagnostics.Process.Start(SupportLink);
		}

		#endregion //Private methods
	}
}
