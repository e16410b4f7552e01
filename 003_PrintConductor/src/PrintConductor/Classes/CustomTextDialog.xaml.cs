/*
 * Edits the interpreter string of a Mapping. The constructor copies it into Header, and only the
 * OK handler writes Header back, so closing the dialog any other way leaves the task unchanged.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Schemes;

namespace PrintConductor.Classes {
  public partial class ParserMethodClass : Window {
    Mapping m_Task;
    string m_Header;
    public string Header {
      get { return m_Header; }
      set { this.m_Header = value; }
    }

    public ParserMethodClass(Mapping task) {
      m_Task = task;
      Header = task.interpreter;
      (Application.Current as IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
      InitializeComponent();
    }

    private void Ok_btn_Click(object sender, RoutedEventArgs e) {
      m_Task.interpreter = Header;
      DialogResult = true;
      Close();
    }
  }
}
