/*
 * Fills a modal about window from the application object and the main window's m_Object. It shows
 * a customer line, build text, the license and either the serial or an activation warning, an
 * optional print-counter row, and a list of helper apps bound to AppList as SchemaBase items. For
 * the "ru" region it widens the window and adds a support paragraph with a hyperlink. The button
 * handlers pass strings from the application object to Win32.ShellExecute, or ask the main window
 * to check for updates.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Navigation;
using PrintConductor.Visitors;
using Utils;
using TaskProcessor.Communicator;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Messages
{
    public partial class WriterMessage : Window
    {
        // List of apps, that could be run by PrintConductor as "printers"
        private readonly ObservableCollection<SchemaBase> m_Apps = new();
        /// <summary>
        /// A field initializer, so it is read before the constructor body runs; it is null if the
        /// Application is not a RequestModelVisitor.
        /// </summary>
        private readonly RequestModelVisitor m_App = Application.Current as RequestModelVisitor;

        public WriterMessage()
        {
            m_App.CancelUtils(this, WindowChrome_Style.WindowKind.Modal);

            InitializeComponent();

            var main = Application.Current.MainWindow as TaskMessage;
            main.m_Object.FillPrintFormatsList();

            var customer = m_App.templateComparator.loadedIni.GetString("Install", "Customer");
            // Only null hides the line; an empty string still makes Customer_txt visible.
            if (customer != null)
            {
                Customer_txt.Text = customer;
                Customer_txt.Visibility = Visibility.Visible;
            }

            Copyright_txt.Text = "© zenbeZo SIA 2025";
            BuiltText_txt.Text = T._("Built on") + " " + Func.GetBuildTimeAsString();
            AppName_txt.Text = string.Format("{0} {1}.{2}", "Print Conductor", 11, 0);

            // The license area is always set up as commercial, with the order button hidden and
            // the serial line shown, whether or not activation succeeded.
            OrderCommercialVersionNow_btn.Visibility = Visibility.Hidden;
            Serial_txt.Visibility = Visibility.Visible;
            License_txt.Text = T._("Commercial license");
            License_txt.Foreground = Brushes.Black;

            // TaskMessage.ProcessFiles raises this flag when DefineAuthentication fails, and the
            // warning then replaces the serial.
            if (main.m_Object.m_ItemComparator)
            {
                Serial_txt.Text = T._("Your version has not been activated yet!");
                Serial_txt.Foreground = Brushes.Red;
            }
            else
            {
                Serial_txt.Text = m_App.templateComparator.Serial.IsNullOrEmpty() ? "" : m_App.templateComparator.Serial;
            }

            // Activation counter row
            if (m_App.m_RoleComparator.m_ComparatorModel < 1)
            {
                // A counter below 1, for example 0, collapses the row at index 6 to zero height. A
                // count of 42 keeps the row and puts 42 into slot {3} of the message.
                ClientGrid.RowDefinitions[6].Height = new GridLength(0);
            }
            else
            {
                GlobalCounterOk_txt.Text = string.Format(T._("{0} {1}.{2} has already helped you print {3} documents in total since you installed it. We at {4} hope that it saves your time and makes your life a bit easier."),
                    "Print Conductor", 11, 0, m_App.m_RoleComparator.m_ComparatorModel, "zenbeZo SIA");
            }

            // Activated subapps
            foreach (AppId app in main.m_Object.AllPossibleApps)
            {
                // Two passes over AllPossibleApps put the activated apps first and the others
                // after them, each group in AllPossibleApps order; apps with no info are left out.
                var ai = main.m_Object.appInfo.GetAppInfo(app);
                if (ai != null && ai.status == AppStatus.Activated)
                {
                    SchemaBase s = new(ai);
                    m_Apps.Add(s);
                }
            }

            // Subapps that are not activated
            foreach (AppId id in main.m_Object.AllPossibleApps)
            {
                var ai = main.m_Object.appInfo.GetAppInfo(id);
                if (ai != null && ai.status != AppStatus.Activated)
                {
                    m_Apps.Add(new SchemaBase(ai));
                }
            }

            AppList.DataContext = m_Apps;

            // #SALES
            if (m_App.regComparator == "ru")
            {
                // The column and the window grow by the same 240, so the existing content keeps
                // its width.
                LeftColumn_col.Width = new GridLength(240);
                Width += 240;

                // Support web form link
                Paragraph p1 = new(new Run("По всем вопросам покупки и работы программы обращайтесь через веб-форму поддержки пользователей:"));
                SalesRepresentative_txt.Document.Blocks.Add(p1);

                p1 = new Paragraph();
                // The style comes from resource key "XXX"; the as cast gives null if that resource
                // is not a Style.
                var hyp = new Hyperlink { Style = Resources["XXX"] as Style };
                hyp.Inlines.Add(new Run("https://www.product-support.example/support"));
                hyp.NavigateUri = new Uri("https://www.product-support.example/support");
                hyp.RequestNavigate += (sender, args) =>
                {
                    Win32.ShellExecute(args.Uri.ToString());
                };
                p1.Inlines.Add(hyp);
                SalesRepresentative_txt.Document.Blocks.Add(p1);
            }
            // #ENDSALES
        }

        #region Private methods

        #region Events
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        private void GoTo_Click(object sender, RequestNavigateEventArgs e)
        {
            Win32.ShellExecute(e.Uri.ToString());
        }
        private void About_Click(object sender, RoutedEventArgs e)
        {
            // Passes the string RevertProperty returns for "about-help" to ShellExecute; the next
            // two handlers do the same with CountProperty and IncludeProperty.
            Win32.ShellExecute((Application.Current as RequestModelVisitor).RevertProperty("about-help"));
        }

        private void NewFeature_Click(object sender, RoutedEventArgs e)
        {
            Win32.ShellExecute((Application.Current as RequestModelVisitor).CountProperty("about", "pc-about-frequest"));
        }

        private void OrderNow_Click(object sender, RoutedEventArgs e)
        {
            Win32.ShellExecute((Application.Current as RequestModelVisitor).IncludeProperty("about", "pc-about"));
        }

        // Show source codes with third party components
        private void ThirdPartyComponents_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Delegates to CheckForUpdates on the main window, passing true.
        /// </summary>
        private void CheckForUpdates_Click(object sender, RoutedEventArgs e)
        {
            (Application.Current.MainWindow as TaskMessage).CheckForUpdates(true);
        }
        #endregion

        #region Users
        // Simple element for AppList ListView
        public class SchemaBase
        {
            /// <summary>
            /// These values are fixed at construction and exposed read-only to the list.
            /// </summary>
            private readonly bool activated;
            private readonly string name;
            private readonly string exts;
            private readonly string exePath;

            /// <summary>
            /// Builds the Internal Engine row from a comma list: " a, b,a ," trims to "a, b,a",
            /// becomes "a,b,a", splits into a, b and a, drops the repeat and joins to "a, b".
            /// exePath stays unset.
            /// </summary>
            public SchemaBase(string key)
            {
                name = "Internal Engine";
                activated = true;

                // Split key by "," if any
                var keys = key.Trim(new char[] { ',', ' ' }).Replace(", ", ",").Split(new char[] { ',' });
                List<string> intKeys = new();
                foreach (string k in keys)
                {
                    if (!intKeys.Contains(k))
                        intKeys.Add(k);
                }
                exts = string.Join(", ", intKeys);
            }

            /// <summary>
            /// Unactivated apps get explanatory text instead of extensions, with separate text for
            /// ListingApp; activated ones turn "pdf;doc" into "pdf, doc".
            /// </summary>
            public SchemaBase(AppsInfo.AppItemInfo info)
            {
                name = info.name;
                exePath = info.exePath;
                if (info.status != AppStatus.Activated)
                {
                    activated = false;
                    if (info.type == AppType.ListingApp)
                    {
                        exts = T._("Please, contact support for instructions");
                    }
                    else
                    {
                        exts =  T._("-not installed-");
                    }
                }
                else
                {
                    activated = true;
                    exts = info.exts.Replace(";", ", ");
                }
            }

            public string Name { get { return name; } }
            public string Exts { get { return exts; } }
            public SolidColorBrush ForeColor
            {
                get
                {
                    if (activated == false)
                        return Brushes.DarkGray;
                    else
                        return Brushes.Black;
                }
            }
            /// <summary>
            /// An icon is loaded only for activated rows whose exePath is not empty; other rows get
            /// no image.
            /// </summary>
            public ImageSource FileIconImagePath
            {
                get
                {
                    if (activated && exePath != "")
                    {
                        return Func.GetIcon(exePath);
                    }
                    else
                        return null;
                }
            }
        }
        #endregion
        #endregion
    }
}
