/*
 * Shows the end-of-job message when some documents failed. It formats the success and failure
 * counts and lets the user send a report with an e-mail address, open detailed statistics, or
 * choose whether printed items are removed. A caller sets the two counts and the two statistic
 * lists, then calls PopProperty, which seeds the checkbox from the main window's m_Facade flag and
 * shows the window modally. The flag is written back only when the window closes through
 * CollectProperty or a successful send.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Dictionaries;
using Cursors = System.Windows.Input.Cursors;
using PrintConductor.Consumers;
using PrintConductor.Visitors;

namespace PrintConductor.Common
{
  /// <summary>
  /// Interaction logic for GetterComparator.xaml
  /// </summary>
  public partial class GetterComparator : Window
  {
    /// <summary>
    /// Main window, cast once here. Every handler reaches the shared flag, the log and the temp
    /// folder through it, so the main window must be a TaskMessage.
    /// </summary>
    private PrintConductor.Messages.TaskMessage m_ExpressionComparator;

    public int _AdapterComparator;
    public int advisorComparator;
    internal List<StatisticPrnItem> serverComparator;
    internal List<StatisticPrnItem> _PrinterComparator;

    public GetterComparator()
    {
      (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Message);

      InitializeComponent();

      m_ExpressionComparator = Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;
    }

    private void InstantiateProperty(object sender, RoutedEventArgs e)
    {
      // Reads the counts when the handler runs, so the caller must set them before it fires.
      Text1_txt.Text = string.Format(T._("Job is finished.\n{0} documets printed successfully.\n{1} documents failed to print."), _AdapterComparator, advisorComparator);
      Text2_txt.Text = string.Format(T._("{0} is unable to print {1} documents.\nPlease send us a bug-report.\nYour E-mail is required to notify you about new fixed version of {0} (for free)."), "Print Conductor", advisorComparator);
    }

    public bool? PopProperty()
    {
      RemovePrintedItems_cbx.IsChecked = m_ExpressionComparator.m_Facade.m_ClassComparator;

      return ShowDialog();
    }

    private void OrderProperty(object sender, TextChangedEventArgs e)
    {
      // This is only a check for "@": "a@b" enables sending, while an empty box or "user" disables
      // it.
      SendReport_btn.IsEnabled = EMail_edt.Text.Contains("@");
    }

    private void CollectProperty(object sender, RoutedEventArgs e)
    {
      m_ExpressionComparator.m_Facade.m_ClassComparator = RemovePrintedItems_cbx.IsChecked.GetValueOrDefault();

      DialogResult = true;
      Close();
    }

    private void InvokeProperty(object sender, RoutedEventArgs e)
    {
      // Log event
      m_ExpressionComparator.config.ExcludeProperty("\"Detailed report\" button clicked");

      Publisher lw = new Publisher() { Owner = this, mock = serverComparator, _Queue = _PrinterComparator };
      lw.DestroyWatcher();
    }

    private void FillProperty(object sender, RoutedEventArgs e)
    {
      RC code = ListProperty(EMail_edt.Text, "");    // Can take some seconds
      if (code != RC.Ok)
      {
        // On any result other than RC.Ok the dialog stays open and the flag is not saved, so the
        // user can try again.
        RichMsgBox.Show(string.Format(T._("Failed to send the report due to \"{0}\".\nPlease, check you Internet connection and try again."), code.GetDescription()),
          T._("Alert"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Asterisk);

        return;
      }

      m_ExpressionComparator.m_Facade.m_ClassComparator = RemovePrintedItems_cbx.IsChecked.GetValueOrDefault();

      DialogResult = true;
      Close();
    }

    /// <summary>
    /// Logs the counts and any non-empty e-mail or comment first, so the copied report contains
    /// them. It then copies the whole log to a unique "log-rep" XML file in the temp folder and
    /// sends that copy.
    /// </summary>
    private RC ListProperty(string spec, string pred)
    {
      // Put to log statistics and user data
      string str = string.Format("Try send EMail: {0} documets printed successfully, {1} documents failed to print", _AdapterComparator, advisorComparator);
      m_ExpressionComparator.config.Info(str);

      if (!spec.IsNullOrEmpty())
        m_ExpressionComparator.config.Info("User E-Mail = " + spec);
      if (!pred.IsNullOrEmpty())
        m_ExpressionComparator.config.Info("User Comment = " + pred);

      // Copy
      string file = FSExtensions.GetUniqueFilepath(m_ExpressionComparator.m_Object.TempFolderPath, "log-rep", "xml");
      // Returned unchanged when the log copy fails, in which case nothing is sent.
      RC res = RC.Op_test;
      if (m_ExpressionComparator.config.CopyTo(file))
      {
        // Send
        res = StructModel.UpdateAuthentication(file, "http://activation.reports.example/helpdeskticketsubmit.php", "PrintConductorReport", 11, 0);

        m_ExpressionComparator.config.Info("Report was sent. rc=" + res.GetDescription());
      }

      return res;
    }
  }
}
