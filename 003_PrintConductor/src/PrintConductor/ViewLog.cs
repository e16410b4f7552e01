/*
 * A log viewer window that shows an HTML file in a WebBrowser control, either modal or modeless. A
 * static flag lets only one modeless viewer be open at a time, and it is cleared when any viewer
 * closes. The clear button resets the main window's log and reloads it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using Microsoft.Win32;
using Utils;
using Utils.Styles;

namespace PrintConductor {
  public partial class ViewLog : Window {
    /// <summary>
    /// Shared by all instances. ShowDialog neither checks nor sets it.
    /// </summary>
    static bool isOpen = false;
    bool isModal;

    public ViewLog(string title) {
      // The custom chrome is applied only from Vista onward; older systems keep the default frame.
      if (OSVersionInfo.VersionNumber >= OSVersionInfo.WinVersion.WinVista) (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.ResizeableDialog);
      InitializeComponent();
      Title = title;
    }

    new public bool? ShowDialog(string fileHtml) {
      WebBrowser.Navigate(new Uri(string.Format("{0}#top", fileHtml)));
      isModal = true;
      return base.ShowDialog();
    }
    new public void Show(string fileHtml) {
      if (isOpen) return;
      isOpen = true;
      WebBrowser.Navigate(new Uri(string.Format("{0}#top", fileHtml)));
      base.Show();
    }
    private void OK_btn_Click(object sender, RoutedEventArgs e) {
      // DialogResult may be set only for a modal window; a modeless window just closes.
      if (isModal) {
        DialogResult = true;
      }
      Close();
    }

    private void ClearLog_btn_Click(object sender, RoutedEventArgs e) {
      MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
      mainWindow.log.Cleanup();
      // Cleanup runs before Setup. The browser then navigates to the log path again, so the view
      // shows the fresh log.
      mainWindow.log.Setup();
      WebBrowser.Navigate(new Uri( string.Format("{0}#top", mainWindow.log.Path) ));
    }

    private void Window_Closed(object sender, EventArgs e) {
      isOpen = false;
      // A modal window always has a DialogResult after closing, so no value means the window was
      // modeless. In that case focus is handed back to the main window.
      if (!DialogResult.HasValue) Application.Current.MainWindow.Focus();
    }
  }
}
