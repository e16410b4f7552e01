using Utils;
using Utils.Controls;
using System;
using System.Windows;
using PrintConductor.Structs;
using Utils.Localization;
using Utils.Styles;
using System.Windows.Threading;

namespace PrintConductor.Classes
{
    public partial class PropertyStrategy
    {
        private readonly ParserImporter algoStrategy;
        private readonly App m_ItemStrategy = Application.Current as App;
        private readonly MainWindow m_FacadeStrategy = Application.Current.MainWindow as MainWindow;
        private string watcherStrategy;

        public PropertyStrategy(ParserImporter task)
        {
            // Without a supplied update descriptor, a fresh one for version 7.0 is used.
            algoStrategy = task ?? new ParserImporter(7, 0);
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
        }

        private void ManageInstance(object sender, RoutedEventArgs e)
        {
            MoveInstance();
            WhatsNew_txt.Text = "What's new:".@_();
            // Loading the release notes is deferred to ContextIdle so the window renders first and
            // the busy indicator is visible.
            Dispatcher.BeginInvoke(new Action(CompareInstance), DispatcherPriority.ContextIdle);
        }

        private void MoveInstance()
        {
            // Only fills the banner once update data is present; before that the text stays empty.
            if (algoStrategy.VersionXmlLoaded)
            {
                if (!algoStrategy.GetNewVersion(out watcherStrategy, out _))
                    m_FacadeStrategy.log.Error("Can not read product version");
                Text_txt.Text = String.Format("{0} version {1} is now available! You are currently using version {2}.{3}".@_("Means: New version was released!"),
                                              "Print Conductor",
                                              watcherStrategy,
                                              7,
                                              0);
            }
        }

        private bool MapInstance()
        {
            try
            {
                BusyIndicator_prg.Show();
                // Fetches update information only if it is not already loaded, so a passed-in
                // descriptor avoids a second request.
                if (!algoStrategy.VersionXmlLoaded)
                    if (!algoStrategy.DownloadVersionXml(m_ItemStrategy.GetVersionInfoXmlLink(""), m_FacadeStrategy.GetUserAgent(), m_FacadeStrategy.log))
                        return false;
                MoveInstance();
                if (!algoStrategy.DecodeVersionXML())
                    return false;
                // The browser stays hidden until the notes finish loading, then the handler shows
                // it.
                News_brw.LoadCompleted += DisableInstance;
                News_brw.NavigateToString(algoStrategy.Schema);
                return true;
            }
            catch (Exception err)
            {
                m_FacadeStrategy.log.Error(err.ToString());
            }
            finally
            {
                // Hides the busy indicator on every path, including failure, which leaves the
                // browser hidden.
                BusyIndicator_prg.Hide();
            }
            return false;
        }

        private void CalculateInstance(object sender, RoutedEventArgs e)
        {
            Win32.ShellExecute(m_ItemStrategy.GetGeneralLink());
            DialogResult = true;
            Close();
        }

        private void CallInstance(object sender, RoutedEventArgs e)
        {
            // Without an update URL the dialog stays open and only logs the error.
            string s = algoStrategy.GetVersionTag("/Product/Version/UpdateURL");
            if (s.IsNullOrEmpty())
            {
                m_FacadeStrategy.log.Error("Can not read tag: \"/Product/Version/UpdateURL\"");
                return;
            }
            Win32.ShellExecute(m_ItemStrategy.GetNewVersionLink(watcherStrategy, s));
            DialogResult = true;
            Close();
        }

        private void CompareInstance()
        {
            MapInstance();
        }

        private void DisableInstance(object sender, System.Windows.Navigation.NavigationEventArgs e)
        {
            News_brw.Visibility = Visibility.Visible;
        }
    }    
}
