/*
 * One step of an activation wizard. ShowAsWizardPage shows the window modally and returns the next
 * step chosen in the Next handler, or null if the window closes any other way. The owner window is
 * passed on to the next step.
 */
using System;
using System.Windows;
using PrintConductor.Common;

namespace PrintConductor.Schemes {
  public partial class Val : Window, Predicate{
    Predicate m_NextPage;
    public Predicate ShowAsWizardPage() {
      ShowDialog();
      return m_NextPage;
    }

    public Val(Window setup) {
      Owner = setup;
      (Application.Current as IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
      InitializeComponent();
      Title = String.Format(Utils.Localization.T._("{0} Activation"), "Print Conductor");
      Text_txt.Text = String.Format(Utils.Localization.T._("Please take a few moments to activate your copy of {0}. Activation protects {0} from illegal distribution and helps ensure that you have a genuine copy of the software."), "Print Conductor");
    }

    void Next_btn_Click(object sender, RoutedEventArgs e) {
      Close();
      // Close comes first, but ShowDialog returns only after this handler finishes, so m_NextPage
      // is set before it is read. An indeterminate (null) radio state counts as the automatic
      // choice.
      if (GetActivationCodeAutomatically_rbt.IsChecked ?? true) {
        m_NextPage = new Definitions.ProxyImporterDef(Owner);
      } else {
        m_NextPage = new Items.Merchant(Owner);
      }
    }
  }
}
