/*
 * Shows the About window. After refreshing the main window's print processor, it fills in the
 * build and version text, sets a fixed trial licence state and shows a print counter only when the
 * main window's count is at least 1. It then binds a list of known apps to AppList. The nested
 * AppEntry is the row model: it exposes a name, a semicolon-separated extension list, a text
 * colour and an icon, and the last three depend on whether the app can be used.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PrintConductor
{
    /// <summary>
    /// Interaction logic for AboutDialog.xaml
    /// </summary>
    public partial class AboutDialog : Window
    {
        ObservableCollection<AppEntry> collectedAppList;
        App thisApp;

        public AboutDialog()
        {
            collectedAppList = new ObservableCollection<AppEntry>();
            thisApp = System.Windows.Application.Current as App;
            // thisApp is assigned first because the styling call goes through it, and the style is
            // applied before InitializeComponent.
            thisApp.SetWindowStyle(this,Utils.Styles.WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();

            MainWindow mainWin = System.Windows.Application.Current.MainWindow as MainWindow;
            // Called before the loops below read AllPossibleApps and appInfo.
            mainWin.printProcessor.Refresh();

            BuiltText_txt.Text = Utils.Localization.T._("Built") + ": " + Utils.Func.GetBuildTimeAsString();
            AppName_txt.Text = string.Format("{0} {1}.{2}", Utils.Global.thisAppName, Utils.Global.thisAppVersion.major, Utils.Global.thisAppVersion.minor) + Utils.Localization.T._(" - 64-bit application");

            // The licence area is always set to trial here: the order button is shown and the
            // serial is hidden.
            OrderCommercialVersionNow_btn.Visibility = Visibility.Visible;
            Serial_txt.Visibility = Visibility.Collapsed;
            License_txt.Text = Utils.Localization.T._("Trial mode");
            License_txt.Foreground = new SolidColorBrush(Utils.Func.ToColor(0xFFCF2828u));

            // With a count below 1, the counter text stays unset and grid row 6 is set to zero
            // height.
            if (mainWin.GlobalCounterOk >= 1)
            {
                // Placeholder {3} takes the counter, while {0} to {2} take the app name and
                // version.
                GlobalCounterOk_txt.Text = string.Format(Utils.Localization.T._("Application has already printed {3} times during its {0} {1}.{2} usage."), Utils.Global.thisAppName, Utils.Global.thisAppVersion.major, Utils.Global.thisAppVersion.minor, mainWin.GlobalCounterOk, Utils.Global.companyName);
            }
            else
            {
                ClientGrid.RowDefinitions[6].Height = new GridLength(0);
            }

            foreach (Utils.AppId i in mainWin.printProcessor.AllPossibleApps)
            {
                Utils.AppsInfo.AppItemInfo ii = mainWin.printProcessor.appInfo.GetAppInfo(i);
                if (ii != null && ii.status == Utils.AppStatus.CanUsed)
                {
                    AppEntry ae = new AppEntry(ii);
                    collectedAppList.Add(ae);
                }
            }
            // A second pass appends the unusable apps, so all usable apps are listed first; apps
            // whose GetAppInfo returns null appear in neither pass.
            foreach (Utils.AppId i in mainWin.printProcessor.AllPossibleApps)
            {
                Utils.AppsInfo.AppItemInfo ii = mainWin.printProcessor.appInfo.GetAppInfo(i);
                if (ii != null && ii.status != Utils.AppStatus.CanUsed)
                {
                    collectedAppList.Add(new AppEntry(ii));
                }
            }
            AppList.DataContext = collectedAppList;
        }
        public class AppEntry
        {
            private bool activationStatusOk;
            private string name;
            private string exts;
            private string exePath;

            /// <summary>
            /// Builds an entry from an extension list. It trims commas and spaces from both ends,
            /// treats ';' as ',', drops repeats while keeping first order, and rejoins with ';'.
            /// Example: " doc,pdf;doc, " trims to "doc,pdf;doc", splits to doc, pdf, doc and gives
            /// "doc;pdf". Inner spaces survive, so "doc, pdf" gives "doc; pdf".
            /// </summary>
            public AppEntry(string _name)
            {
                name = "";
                activationStatusOk = true;

                string[] aExts = _name.Trim(new char[] { ',', ' ' }).Replace(";", ",").Split(new char[] { ',' });

                System.Collections.Generic.List<string> xLst = new List<string>();
                foreach (string ii in aExts)
                {
                    if (xLst.Contains(ii) == false)
                        xLst.Add(ii);
                }
                exts = string.Join(";", xLst);
            }

            public AppEntry(Utils.AppsInfo.AppItemInfo _src)
            {
                name = _src.name;
                exePath = _src.exePath;

                // Unusable apps get a message in place of extensions, with a separate message for
                // GhostPCL, and return before _src.exts is read.
                if (_src.status != Utils.AppStatus.CanUsed)
                {
                    activationStatusOk = false;
                    if (_src.type == Utils.AppId.GhostPCL)
                    {
                        exts = Utils.Localization.T._("NoGSinstalled", "NoGSinstalled!");
                    }
                    else
                    {
                        exts = Utils.Localization.T._("NoSuchApp", "NoSuchApp!");
                    }
                    return;
                }

                activationStatusOk = true;
                // filesFilter_splitter separators become ';', the same joiner the other
                // constructor uses.
                exts = _src.exts.Replace(Utils.Global.filesFilter_splitter, ";");
            }

            public string Name 
            { 
                get 
                {
                    return name; 
                } 
            }
            public string Exts 
            { 
                get 
                {
                    return exts;
                } 
            }
            /// <summary>
            /// Grey for unusable entries, black otherwise.
            /// </summary>
            public System.Windows.Media.SolidColorBrush ForeColor
            {
                get
                {
                    if (activationStatusOk == false)
                    {
                        return System.Windows.Media.Brushes.DarkGray;
                    }
                    return System.Windows.Media.Brushes.Black;
                }
            }
            public System.Windows.Media.ImageSource FileIconImagePath
            {
                get
                {
                    // No icon is returned for unusable entries or an empty path; otherwise GetIcon
                    // runs on every read of the property.
                    if (activationStatusOk == false || exePath == "")
                        return null;
                    return Utils.Func.GetIcon(exePath, true);
                }
            }
        }

        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            System.Diagnostics.Process.Start(e.Uri.ToString());
        }

        private void RequestNewFeature_btn_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start((System.Windows.Application.Current as App).GetContactSupportLink("NewFeature_Label", "Request new feature"));
        }

        private void OrderCommercialVersionNow_btn_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start((System.Windows.Application.Current as App).GetOrderLink("NewFeature_Label", "Buy commercial version"));
        }

        private void ThirdPartyComponents_btn_Click(object sender, RoutedEventArgs e)
        {
        }
    }
}
