/*
 * Runs the manual activation step of the activation wizard as a modal window. When loaded, it
 * fills the serial and authentication fields from the main window's activation object. Each edit
 * of the activation code re-runs the same Check that decides whether Next is enabled. Next saves
 * the key and picks ActivationFinish_Dialog as the following page, and Back picks the start page.
 * ShowAsWizardPage shows the window and returns whichever page a handler chose, or null if the
 * window closed some other way.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Diagnostics;
using Utils;
using Utils.Localization;

namespace PrintConductor
{
    public partial class ActivationManually_Dialog : Window, IWizard_Dialog
    {
        #region Construction

        /// <summary>
        /// The cast to MainWindow uses `as`, so if the main window is of another type mw is null
        /// and the title lookup below throws.
        /// </summary>
        public ActivationManually_Dialog( Window owner )
        {
            Owner = owner;
            mw = Application.Current.MainWindow as MainWindow;

            ( Application.Current as App ).SetWindowStyle( this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog );

            InitializeComponent();

            Title = string.Format( T._( "{0}. Activation" ), mw.Title );
            // The localized text is formatted with the main window title, the string "7.0" built
            // from 7 and 0, and the current user name.
            Text_txt.Text = string.Format( T._( "#[RU]Для активации {0} обратитесь в техническую поддержку: mailto:{1}?subject=Активация {0} {2} {3} WPF&body=Serial Number: &~azscript~&qmmsiua3mqijg3fz2aasoz_hdsw3mzs3lre4tfz7qofhqkqcgcye&Authentication Number: &~azscript~&lpvkfrdnhq4ureh6ozqfhqkqcgcye&User:&~azscript~&gu3reafnk44bnv_nfmqfhqkqcgcye" ), mw.Title, string.Format( "{0}.{1}", 7, 0 ), Environment.UserName );
        }

        #endregion
        #region Handler events

        private void ActivationManually_Dialog_Loaded( object sender, RoutedEventArgs e )
        {
            // This runs on Loaded rather than in the constructor, so the fields are filled once
            // the XAML controls exist and the window is about to appear.
            SerialNumber_edt.Text = mw.activation.GetSerial( 6 );
            AuthenticationNumber_edt.Text = mw.activation.GetAuthID();
        }

        private void Next_btn_Click( object sender, RoutedEventArgs e )
        {
            // The code is checked again here, so a code that fails Check shows an error message
            // and leaves the dialog open.
            if( !IsNeedConnect() )
            {
                StyledMessageBox.Show( T._( "#[RU]Ошибка в коде активации!" ), "", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk );
                return;
            }
            // If the key is not saved, the dialog stays open and m_WizardPage keeps its old value.
            if( !mw.activation.SaveActivationKey( ActivationCode_edt.Text ) )
            {
                StyledMessageBox.Show( T._( "#[RU]Ошибка при сохранении активации!" ), "", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk );
                return;
            }

            // Close only ends the modal loop after this handler returns, so the page assigned next
            // is still set when ShowAsWizardPage reads it.
            Close();
            // The next page gets the same Owner, because this window is closing.
            m_WizardPage = new ActivationFinish_Dialog( Owner );
        }

        private void Back_btn_Click( object sender, RoutedEventArgs e )
        {
            Close();
            m_WizardPage = new ActivationWizard_StartPage( Owner );
        }

        private void Hyperlink_RequestNavigate( object sender, System.Windows.Navigation.RequestNavigateEventArgs e )
        {
            // Adds the main window title as the subject and the serial and authentication numbers
            // as the body, then lets the shell open the resulting URI.
            Process.Start( e.Uri.ToString() + "?subject=" + mw.Title + "&body=Serial Number: " + SerialNumber_edt.Text + "\n\rAuthentication Number: " + AuthenticationNumber_edt.Text );
        }

        #endregion
        #region Events

        /// <summary>
        /// Hides Window.ShowDialog, so it runs only through a reference typed as this class, as in
        /// ShowAsWizardPage. Next starts in the state that matches the current code.
        /// </summary>
        public new bool? ShowDialog()
        {
            Next_btn.IsEnabled = IsNeedConnect();

            return base.ShowDialog();
        }

        #endregion
        #region Routines

        /// <summary>
        /// Returns true only for ActivationDisabledForThisKey or ActivationAlreadyDone. Every other
        /// result code disables Next and blocks saving.
        /// </summary>
        private bool IsNeedConnect()
        {
            Activation.RC res = mw.activation.Check( ActivationCode_edt.Text, 6 );
            return ( res == Activation.RC.ActivationDisabledForThisKey || res == Activation.RC.ActivationAlreadyDone );
        }

        /// <summary>
        /// Check runs again on every change to the code text.
        /// </summary>
        private void ActivationCode_edt_TextChanged( object sender, TextChangedEventArgs e )
        {
            Next_btn.IsEnabled = IsNeedConnect();
        }

        #endregion
        #region Variables

        MainWindow mw;

        /// <summary>
        /// Stays null unless Next succeeds or Back is pressed, so closing from the title bar makes
        /// ShowAsWizardPage return null.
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
