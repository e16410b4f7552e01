/*
 * Runs a dialog reporting a newer version: on load it fills the version text, then, once the
 * window has rendered, obtains update data if none is present and shows the release notes as HTML.
 * One button opens a download address built from the new version and an update tag, another opens
 * the string PrepareUtils returns; both close with a positive result.
 */
using System;
using System.Windows.Media.Animation;
using System.Windows;
using System.Windows.Threading;
using Microsoft.Win32;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using Utils;

namespace PrintConductor.Messages
{
	public partial class ContainerContainerMessage : Window
	{
		readonly RequestModelVisitor m_SchemaComparator = Application.Current as RequestModelVisitor;
		readonly TaskMessage setterComparator = (Application.Current as RequestModelVisitor).MainWindow as TaskMessage;
		private readonly PredicateModel configurationComparator;
		string _GlobalComparator;
		
		public ContainerContainerMessage (PredicateModel task)
		{
			// A null argument falls back to a new PredicateModel built from 11 and 0.
			this.configurationComparator = (task ?? new PredicateModel (11, 0));
			(Application.Current as RequestModelVisitor).CancelUtils (this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog_WithIcon);
			
			InitializeComponent ();
		}

		void SearchProperty (object sender, RoutedEventArgs e)
		{
			DefineProperty();
			WhatsNew_txt.Text = Localization.T._ ("What's new:");
			// ContextIdle runs ReflectProperty after pending layout and rendering, so the window
			// is already visible while the busy indicator runs.
			this.Dispatcher.BeginInvoke (new Action (ReflectProperty), DispatcherPriority.ContextIdle, null);
		}

		private void DefineProperty()
		{
			// A failed version read is logged, but the text is still formatted with whatever
			// _GlobalComparator holds.
			if (configurationComparator.PatchSingleton()) {
				decimal? _InterceptorBase;
				if (!configurationComparator.InitSingleton (out _GlobalComparator, out _InterceptorBase)) {
					m_SchemaComparator.contextComparator.Error ("Can not read product version");
				}
				Text_txt.Text = string.Format (Localization.T._ ("{0} version {1} is now available! You are currently using version {2}.{3}", "Means: New version was released!"),
				                               "Print Conductor", _GlobalComparator, 11, 0);
			}
		}

		private bool CloneProperty()
		{
			try {
				BusyIndicator_prg.Show();
				// With no data present, VerifySingleton is asked to obtain it and failure ends the
				// attempt; DefineProperty then runs again so the text reflects the loaded data.
				if (!configurationComparator.PatchSingleton() && !configurationComparator.VerifySingleton (m_SchemaComparator.VerifyUtils(""), setterComparator.CalculateContainer(), m_SchemaComparator.contextComparator)) {
					return false;
				}
				DefineProperty();
				if (!configurationComparator.CalculateSingleton()) {
					return false;
				}
				// The browser becomes visible only after the HTML finishes loading.
				News_brw.LoadCompleted += new System.Windows.Navigation.LoadCompletedEventHandler (this.MapProperty);
				News_brw.NavigateToString (this.configurationComparator._RoleModel);
				return true;
			} catch (Exception ex) {
				m_SchemaComparator.contextComparator.Error (ex.ToString());
			} finally {
				BusyIndicator_prg.Hide();
			}
			return false;
		}
		
		void FindProperty (object sender, RoutedEventArgs e)
		{
			Win32.ShellExecute (m_SchemaComparator.PrepareUtils());
			DialogResult = true;
			Close();
		}
		
		void SelectProperty (object sender, RoutedEventArgs e)
		{
			string _HelperBase = configurationComparator.CancelSingleton ("/Product/Version/UpdateURL");
			// Without an update tag the error is logged and the dialog stays open.
			if (_HelperBase.IsNullOrEmpty()) {
				m_SchemaComparator.contextComparator.Error ("Can not read tag: \"/Product/Version/UpdateURL\"");
				return;
			}
			Win32.ShellExecute (m_SchemaComparator.AddUtils (_GlobalComparator, _HelperBase));
			DialogResult = true;
			Close();
		}
		
		private void ReflectProperty()
		{
			CloneProperty();
		}

		void MapProperty (object sender, System.Windows.Navigation.NavigationEventArgs e)
		{
            News_brw.Visibility = Visibility.Visible;
		}
	}
}
