/*
 * Two result dialogs shown after a print run. The first reports how many files printed and the
 * elapsed time. The second reports ok and failed counts and can send the application log as a
 * report. The caller must fill the public and internal fields before showing either window,
 * because the Loaded handlers format them into text. Both windows copy the main window's
 * removePrintedItemsFromTheList into a checkbox when shown and write it back only when the user
 * confirms. Both hand their file and error lists to PrintEstimationDialog for a detailed report.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Microsoft.Win32;
using static TaskProcessor.Communicator.Printer;
using Utils.Styles;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Security.Policy;
using Utils.Localization;

namespace PrintConductor {
  public partial class StatistisSuccess : Window {
    MainWindow m;
    public int printedOk = 0;
    public TimeSpan timeSpent;
    /// <summary>
    /// Holds one entry per printed file: a string, its FileType and an int. The list is passed
    /// unchanged to PrintEstimationDialog as its page totals.
    /// </summary>
    internal List<Tuple<string, FileType, int>> printedFiles;
    internal List<Tuple<string, ERetcode>> printErrors;

    public StatistisSuccess() {
      (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
      InitializeComponent();
      m = Application.Current.MainWindow as MainWindow;
    }

    private void Window_Loaded(object sender, RoutedEventArgs e) {
      // The TimeSpan custom format pads the hours, minutes and seconds components to two digits,
      // so 1 h 2 min 3 s becomes 01:02:03.
      Text_txt.Text = string.Format( T._("Printed {0} files in {1}"), printedOk, string.Format( "{0:hh':'mm':'ss} (hours:minutes:seconds)", timeSpent) );
    }

    /// <summary>
    /// This hides Window.ShowDialog with new, so the checkbox is primed only when the call is made
    /// through this type.
    /// </summary>
    new public bool? ShowDialog() {
      RemovePrintedItems_cbx.IsChecked = m.removePrintedItemsFromTheList;
      return base.ShowDialog();
    }
    private void Ok_Click(object sender, RoutedEventArgs e) {
      // An indeterminate checkbox counts as unchecked. Closing the window any other way leaves the
      // main window's flag unchanged.
      m.removePrintedItemsFromTheList = RemovePrintedItems_cbx.IsChecked ?? false;
      DialogResult = true;
      Close();
    }

    private void ShowStat_Click(object sender, RoutedEventArgs e) {
      PrintEstimationDialog printEstimationDialog = new PrintEstimationDialog() {
        Owner = this,
        _totalPages = printedFiles,
        _errorList = printErrors
      };
      printEstimationDialog.ShowDetailedReport();
    }
  }



  public partial class StatisticError : Window {
    MainWindow m;
    public int printedOk = 0;
    public int printedErr = 0;
    internal List<Tuple<string, FileType, int>> printedFiles;
    internal List<Tuple<string, ERetcode>> printErrors;
    
    public StatisticError() {
      (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
      InitializeComponent();
      m = Application.Current.MainWindow as MainWindow;
    }

    private void Window_Loaded(object sender, RoutedEventArgs e) {
      Text1_txt.Text = string.Format( T._("Printed {0} ok, {1} with errors"), printedOk, printedErr );
      Text2_txt.Text = string.Format( T._("If you are ready to share -send to {0} email-report to the developer for review how many issues there are and how they are described.\r\nThanks for your help!"), SendReport_btn.Content, printedErr );
    }

    new public bool? ShowDialog() {
      RemovePrintedItems_cbx.IsChecked = m.removePrintedItemsFromTheList;
      return base.ShowDialog();
    }

    private void EMail_TextChanged(object sender, TextChangedEventArgs e) {
      // The button is enabled only when the text contains an @ character.
      SendReport_btn.IsEnabled = EMail_edt.Text.Contains("@");
    }

    private void Ok_Click(object sender, RoutedEventArgs e) {
      m.removePrintedItemsFromTheList = RemovePrintedItems_cbx.IsChecked ?? false;
      DialogResult = true;
      Close();
    }

    private void ShowStat_Click(object sender, RoutedEventArgs e) {
      PrintEstimationDialog printEstimationDialog = new PrintEstimationDialog() {
        Owner = this,
        _totalPages = printedFiles,
        _errorList = printErrors
      };
      printEstimationDialog.ShowDetailedReport();
    }

    private void SendReport_Click(object sender, RoutedEventArgs e) {
      ERetcode rv = SendReport(EMail_edt.Text, "");
      // On failure the dialog stays open, so the user can try again or press OK.
      if (rv != ERetcode.rc_Ok) {
        _= StyledMessageBox.Show(string.Format(T._("Report sending failed with error {0} !"), Func.GetErrorCodeString(rv)), T._("ERROR!"), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk);
        return;
      }
      m.removePrintedItemsFromTheList = RemovePrintedItems_cbx.IsChecked ?? false;
      DialogResult = true;
      Close();
    }

    /// <summary>
    /// Writes the email and the description into the application log, copies the whole log to a
    /// unique file in the print processor's temp folder and posts that copy to the report server.
    /// It returns rc_CantCreateFile if the copy fails; otherwise it returns the post result, which
    /// is also logged.
    /// </summary>
    private ERetcode SendReport(string email, string descrLog) {
      m.log.Log("Sending performance report to developer:");
      if (!email.IsNullOrEmpty()) m.log.Log("Email:\t" + email + "\r\n");
      if (!descrLog.IsNullOrEmpty()) m.log.Log("Description:\t" + descrLog + "\r\n\r\n");
      string f = Func.GetUniqueFilepath(m.printProcessor.TempFolderPath, "PreportCopy_", ".log");
      ERetcode rv = ERetcode.rc_CantCreateFile;
      if (m.log.CopyTo(f)) {
        rv = ZenbeZoReport.PostToHTTP(f, "http://" + m.reportServer + "/PerformanceReport", "/PerformanceReport", 7, 0);
        m.log.Log("Report was sent with result: " + Func.GetErrorCodeString(rv) + "\r\n");
      }
      return rv;
    }
  }
}
