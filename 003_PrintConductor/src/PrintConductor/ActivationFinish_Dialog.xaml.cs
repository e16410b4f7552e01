/*
 * Final page of the activation wizard: ShowAsWizardPage shows it modally and OK closes it. Since
 * nextPage is never assigned here, that method returns null.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor
{
    /// <summary>
    /// Interaction logic for ActivationFinish_Dialog.xaml
    /// </summary>
    public partial class ActivationFinish_Dialog : Window, IWizard_Dialog
    {
        public IWizard_Dialog ShowAsWizardPage()
        {
            this.ShowDialog();
            return nextPage;
        }
        IWizard_Dialog nextPage;

        public ActivationFinish_Dialog(System.Windows.Window owner)
        {
            Owner = owner;
            (System.Windows.Application.Current as App).SetWindowStyle(this,Utils.Styles.WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();
            Title = string.Format(Utils.Localization.T._("Program {0} Activation"), Utils.Global.thisAppName);
        }

        private void OK_btn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Hides Window.ShowDialog with new so Text_txt is filled first. ShowAsWizardPage's call
        /// binds here, but a call through a Window reference would skip the text.
        /// </summary>
        public new System.Nullable<bool> ShowDialog()
        {
            Text_txt.Text = string.Format(Utils.Localization.T._("Program {0} is ready to use."), Utils.Global.thisAppName);
            return base.ShowDialog();
        }

    }
}
