/*
 * Lets the user choose a data file on OK and loads it as encrypted rules into m_Setter. The
 * property flag records whether the load gave a non-null result and is reset to false on Loaded.
 */
using FCEncryption;
using Microsoft.Win32;
using System.Windows;
using Com = PrintConductor.Common;

namespace PrintConductor.Roles
{
    /// <summary>
    /// Interaction logic for FilterAdvisorRole.xaml
    /// </summary>
    public partial class FilterAdvisorRole
    {
        private Rules.Reponse m_Setter;
        private bool property;

        public bool WriteRelativeFilePath
        {
            get;
            set;
        } = true;

        public FilterAdvisorRole()
        {
            InitializeComponent();
            Loaded += CheckPredicate;
            Ok_btn.Click += ManagePredicate;
        }

        private void CheckPredicate(object reference, RoutedEventArgs vis)
        {
            property = false;
        }

        private void ManagePredicate(object instance, RoutedEventArgs ord)
        {
            var file = Utils.ChooseOutputDataFile();
            // A cancelled or empty choice leaves m_Setter and the flag unchanged; deserialization
            // errors are not caught here.
            if (string.IsNullOrEmpty(file)) return;

            m_Setter = Com.Serialization<Rules.Reponse>.DeserializeEncryptedFormat(file);
            property = m_Setter != null;
        }
    }
}
