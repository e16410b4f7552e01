/*
 * Dialog that announces a newer product release and shows its release notes in an embedded
 * browser. When it loads, it fills in the version sentence and a localized header, then queues the
 * release-notes load at idle priority. That load downloads the version XML if the supplied
 * descriptor lacks it, redraws the version sentence, decodes the XML and navigates the browser to
 * the decoded markup. Each of the two buttons opens a link through the shell and closes the dialog
 * with a true result; the update button does so only when the XML yields an update URL.
 */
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
        private readonly UpdateInfo updateInfo;
        private readonly App app = Application.Current as App;
        private readonly MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
        /// <summary>
        /// Filled by ShowVersionText from the loaded XML; CallInstance passes it into the
        /// new-version link.
        /// </summary>
        private string newVersion;

        public PropertyStrategy(UpdateInfo info)
        {
            // Without a supplied update descriptor, a fresh one for version 7.0 is used.
            updateInfo = info ?? new UpdateInfo(7, 0);
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
        }

        private void ManageInstance(object sender, RoutedEventArgs e)
        {
            ShowVersionText();
            WhatsNew_txt.Text = "What's new:".@_();
            // ContextIdle defers the download until the dispatcher has no other pending work, so
            // the dialog can appear before any network work begins.
            Dispatcher.BeginInvoke(new Action(LoadReleaseNotes), DispatcherPriority.ContextIdle);
        }

        private void ShowVersionText()
        {
            // Without loaded XML the sentence is left unchanged; TryLoadReleaseNotes calls this
            // again after it downloads the XML.
            if (updateInfo.VersionXmlLoaded)
            {
                if (!updateInfo.GetNewVersion(out newVersion, out _))
                    mainWindow.log.Error("Can not read product version");
                Text_txt.Text = String.Format("{0} version {1} is now available! You are currently using version {2}.{3}".@_("Means: New version was released!"),
                                              "Print Conductor",
                                              newVersion,
                                              7,
                                              0);
            }
        }

        private bool TryLoadReleaseNotes()
        {
            try
            {
                BusyIndicator_prg.Show();
                if (!updateInfo.VersionXmlLoaded)
                    if (!updateInfo.DownloadVersionXml(app.GetVersionInfoXmlLink(""), mainWindow.GetUserAgent(), mainWindow.log))
                        return false;
                // Called again here because the download just above may be what first made the XML
                // available.
                ShowVersionText();
                if (!updateInfo.DecodeVersionXML())
                    return false;
                // The browser is made visible only once the markup has finished loading.
                News_brw.LoadCompleted += News_brw_LoadCompleted;
                News_brw.NavigateToString(updateInfo.Schema);
                return true;
            }
            catch (Exception err)
            {
                mainWindow.log.Error(err.ToString());
            }
            finally
            {
                // Runs on success, on failure and after a caught exception, so the busy indicator
                // is hidden in every case.
                BusyIndicator_prg.Hide();
            }
            return false;
        }

        private void CalculateInstance(object sender, RoutedEventArgs e)
        {
            Win32.ShellExecute(app.GetGeneralLink());
            DialogResult = true;
            Close();
        }

        private void CallInstance(object sender, RoutedEventArgs e)
        {
            string updateUrl = updateInfo.GetVersionTag("/Product/Version/UpdateURL");
            // With no update URL, the failure is logged and the dialog stays open with no result
            // set.
            if (updateUrl.IsNullOrEmpty())
            {
                mainWindow.log.Error("Can not read tag: \"/Product/Version/UpdateURL\"");
                return;
            }
            Win32.ShellExecute(app.GetNewVersionLink(newVersion, updateUrl));
            DialogResult = true;
            Close();
        }

        private void LoadReleaseNotes()
        {
            TryLoadReleaseNotes();
        }

        private void News_brw_LoadCompleted(object sender, System.Windows.Navigation.NavigationEventArgs e)
        {
            News_brw.Visibility = Visibility.Visible;
        }
    }    
}
