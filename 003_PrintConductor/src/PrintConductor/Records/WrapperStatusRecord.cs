/*
 * Builds the About window in its constructor from application state. It shows the customer name
 * from the loaded INI, the build time, a fixed product version, the activation state, a print
 * counter and a list of applications. The list is a collection of ResolverImporterDef rows bound
 * through AppList.DataContext. Each row turns an AppItemInfo into the name, extension list, colour
 * and icon the view binds to. When m_ExporterStrategy is "ru", the window is widened and a Russian
 * support paragraph with a hyperlink is added. The remaining handlers close the window, open web
 * pages through Win32.ShellExecute or ask the main window to check for updates.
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
using Utils;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Schemes;

namespace PrintConductor.Records
{
    /// <summary>
    /// Логика взаимодействия для AboutDialog.xaml
    /// </summary>
    public partial class WrapperStatusRecord : Window
    {
        /// <summary>
        /// Rows bound to AppList, filled once in the constructor with installed apps first.
        /// </summary>
        private ObservableCollection<ResolverImporterDef> m_Initializer = new ObservableCollection<ResolverImporterDef>();
        /// <summary>
        /// Initialised before the constructor body runs, so ManageValue and the INI and counter
        /// reads below can use it; it is null if the application is not an IssuerStatusSchema.
        /// </summary>
        private IssuerStatusSchema m_Serializer = Application.Current as PrintConductor.Schemes.IssuerStatusSchema;

        public WrapperStatusRecord()
        {
            m_Serializer.ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Settings);

            InitializeComponent();
            var parent = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
            parent.m_Event.FillPrintFormatsList();

            // Customer_txt is made visible only when the Install section has a Customer entry; a
            // missing key returns the null default.
            string customer = m_Serializer._HelperStrategy.loadedIni.GetString("Install", "Customer", null);
            if (customer != null)
            {
                Customer_txt.Text = customer;
                Customer_txt.Visibility = Visibility.Visible;
            }

            Copyright_txt.Text = "© zenbeZo SIA 2025";
            BuiltText_txt.Text = T._("Built on") + " " + Func.GetBuildTimeAsString();

            // Formats to "Print Conductor 11.0".
            AppName_txt.Text = string.Format("{0} {1}.{2}", "Print Conductor", 11, 0);

            OrderCommercialVersionNow_btn.Visibility = System.Windows.Visibility.Hidden;
            Serial_txt.Visibility = System.Windows.Visibility.Visible;
            License_txt.Text = T._("Commercial license");
            License_txt.Foreground = Brushes.Black;
            // The license line is always Commercial; only the serial line changes, to a red
            // warning while paramStrategy is true and otherwise to the stored serial or an empty
            // string.
            if (parent.m_Event.paramStrategy == true)
            {
                Serial_txt.Text = T._("Your version has not been activated yet!");
                Serial_txt.Foreground = Brushes.Red;
            }
            else
            {
                Serial_txt.Text = String.IsNullOrEmpty(m_Serializer._HelperStrategy.Serial) ? "" : m_Serializer._HelperStrategy.Serial;
            }
            // A counter below 1 collapses row 6 of the grid and hides the message. Otherwise a
            // count of 250 reads "... has already helped you print 250 documents in total ...".
            if (m_Serializer._InvocationStrategy._ValueImporter < 1)
            {
                ClientGrid.RowDefinitions[6].Height = new GridLength(0);
            }
            else
            {
                GlobalCounterOk_txt.Text = String.Format(T._("{0} {1}.{2} has already helped you print {3} documents in total since you installed it. We at {4} hope that it saves your time and makes your life a bit easier."), "Print Conductor", 11, 0, m_Serializer._InvocationStrategy._ValueImporter, "zenbeZo SIA");
            }
            // Two passes over the same list put every installed app before every other one and
            // keep the order of AllPossibleApps within each group; apps with no info are left out.
            foreach (Utils.AppId app_id in parent.m_Event.AllPossibleApps)
            {
                Utils.AppsInfo.AppItemInfo itemInfo = parent.m_Event.appInfo.GetAppInfo(app_id);
                if ((itemInfo != null) && (itemInfo.status == Utils.AppStatus.Installed))
                {
                    m_Initializer.Add(new ResolverImporterDef(itemInfo));
                }
            }
            foreach (Utils.AppId app_id in parent.m_Event.AllPossibleApps)
            {
                Utils.AppsInfo.AppItemInfo itemInfo = parent.m_Event.appInfo.GetAppInfo(app_id);
                if ((itemInfo != null) && (itemInfo.status != Utils.AppStatus.Installed))
                {
                    m_Initializer.Add(new ResolverImporterDef(itemInfo));
                }
            }

            AppList.DataContext = m_Initializer;
            // The column and the window grow by the same 240 units to make room for the Russian
            // support text.
            if (m_Serializer.m_ExporterStrategy == "ru")
            {
                LeftColumn_col.Width = new GridLength(240);
                this.Width += 240;
                Paragraph p1 = new Paragraph(new Run("По всем вопросам покупки и работы программы обращайтесь через веб-форму поддержки пользователей:"));
                SalesRepresentative_txt.Document.Blocks.Add(p1);
                p1 = new Paragraph();
                // The style is looked up under the key "XXX" in this window's resources; the cast
                // yields null if that entry is missing or is not a Style.
                var hyperLinkContact = new Hyperlink() { Style = this.Resources["XXX"] as Style };
                hyperLinkContact.Inlines.Add(new Run("https://www.product-support.example/support"));
                hyperLinkContact.NavigateUri = new Uri("https://www.product-support.example/support");
                // Opens the link through Process.Start, unlike DisableStatus, which uses
                // Win32.ShellExecute.
                hyperLinkContact.RequestNavigate += (s, e) => Process.Start(e.Uri.ToString());
                p1.Inlines.Add(hyperLinkContact);
                SalesRepresentative_txt.Document.Blocks.Add(p1);
            }
        }

        /// <summary>
        /// Read-only row model for the app list; specificationMethod decides the text colour and
        /// whether an icon is loaded.
        /// </summary>
        public class ResolverImporterDef
        {
            private string m_TokenMethod;
            private string descriptorMethod;
            private string iteratorMethod;
            private bool specificationMethod;

            public ResolverImporterDef(string reference)
            {
                this.m_TokenMethod = "Internal Engine";
                specificationMethod = true;
                // Normalises a comma list and drops repeats in first-seen order: " pdf, doc,pdf, "
                // trims to "pdf, doc,pdf", becomes "pdf,doc,pdf", splits into pdf, doc, pdf and is
                // joined as "pdf, doc".
                var formats = reference.Trim(new char[] { ',', ' ' }).Replace(", ", ",").Split(',');
                var descriptorStrategy = new List<string>();
                foreach (var value in formats)
                {
                    if (!descriptorStrategy.Contains(value))
                        descriptorStrategy.Add(value);
                }
                this.descriptorMethod = String.Join(", ", descriptorStrategy);
            }

            public ResolverImporterDef(Utils.AppsInfo.AppItemInfo setup)
            {
                this.m_TokenMethod = setup.name;
                this.iteratorMethod = setup.exePath;
                // Apps that are not installed are greyed and show a note instead of extensions,
                // and SurfaceArea gets a contact-support note.
                if (setup.status != Utils.AppStatus.Installed)
                {
                    specificationMethod = false;
                    if (setup.type == Utils.AppId.SurfaceArea)
                    {
                        this.descriptorMethod = T._("Please, contact support for instructions");
                    }
                    else
                    {
                        this.descriptorMethod = T._("-not installed-");
                    }
                }
                else
                {
                    specificationMethod = true;
                    // Turns the semicolon list into display form, so "pdf;doc" becomes "pdf, doc".
                    this.descriptorMethod = setup.exts.Replace(";", ", ");
                }
            }

            public string Name { get { return m_TokenMethod; } }
            public string Exts { get { return descriptorMethod; } }
            public SolidColorBrush ForeColor
            {
                get
                {
                    return (specificationMethod) ? Brushes.Black : Brushes.DarkGray;
                }
            }
            public ImageSource FileIconImagePath
            {
                get
                {
                    // Disabled rows and rows whose path is the empty string get no icon.
                    return ((specificationMethod) && (iteratorMethod != "")) ? Func.GetIcon(iteratorMethod) : null;
                }
            }
        }

        private void CompareStatus(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Открытие страницы сайта при нажатии на HyperLink
        /// </summary>
        private void DisableStatus(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            Win32.ShellExecute(e.Uri.ToString());
        }

        private void ResetStatus(object sender, RoutedEventArgs e)
        {
            // The help address comes from the application object under the key "about-help".
            Win32.ShellExecute((Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ReflectValue("about-help"));
        }

        /// <summary>
        /// Открытие страницы сайта : способы добавить формат
        /// </summary>
        private void SetStatus(object sender, RoutedEventArgs e)
        {
            // This handler and IncludeStatus both pass "about" plus a page key to the application
            // object to build the address.
            Win32.ShellExecute((Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ValidateValue("about", "pc-about-frequest"));
        }

        /// <summary>
        /// Кнопка "Buy Now" -> покупка license-ключа
        /// </summary>
        private void IncludeStatus(object sender, RoutedEventArgs e)
        {
            Win32.ShellExecute((Application.Current as PrintConductor.Schemes.IssuerStatusSchema).SetupValue("about", "pc-about"));
        }

        private void AwakeStatus(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Check for updates
        /// </summary>
        private void RunStatus(object sender, RoutedEventArgs e)
        {
            (Application.Current.MainWindow as Structs.Advisor).CheckForUpdates(true);
        }

    }
}
