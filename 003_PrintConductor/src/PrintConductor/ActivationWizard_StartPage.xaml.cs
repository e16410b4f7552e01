/*
 * Runs the first activation wizard page, where the user picks automatic or manual activation. Next
 * closes the window and stores a new dialog for the chosen way, sharing the same Owner.
 * ShowAsWizardPage shows this window modally and returns that stored page, which is itself an
 * IWizard_Dialog and can be shown in the same way.
 */
using System.Windows;
using System.Windows.Controls;
using Utils.Localization;

namespace PrintConductor
{
    public partial class ActivationWizard_StartPage : Window, IWizard_Dialog
    {
        #region Construction

        public ActivationWizard_StartPage( Window owner )
        {
            Owner = owner;

            ( Application.Current as App ).SetWindowStyle( this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog );

            InitializeComponent();

            Title = string.Format( T._( "{0}. Activation" ), Application.Current.MainWindow.Title );
            Text_txt.Text = string.Format( T._( "#[RU]Для подтверждения лицензии {0} нужно указать способ активации:" ), Application.Current.MainWindow.Title );
        }

        #endregion
        #region Handler events

        private void Next_btn_Click( object sender, RoutedEventArgs e )
        {
            Close();

            // IsChecked is nullable; `?? true` treats an indeterminate state as automatic, and
            // only an explicit false leads to the manual dialog.
            if( GetActivationCodeAutomatically_rbt.IsChecked ?? true )
                m_WizardPage = new ActivationAutomatically_Dialog( Owner );
            else
                m_WizardPage = new ActivationManually_Dialog( Owner );
        }

        #endregion
        #region Variables

        /// <summary>
        /// Null if the window closes without Next.
        /// </summary>
        private IWizard_Dialog m_WizardPage;

        #endregion
        #region IWizard_Dialog interface

        public IWizard_Dialog ShowAsWizardPage()
        {
            ShowDialog();
            return m_WizardPage;
        }

        #endregion
    }
}
