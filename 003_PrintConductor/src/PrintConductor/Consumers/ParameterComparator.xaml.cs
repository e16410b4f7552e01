/*
 * Shows a log file either modally through SetupProperty or modelessly through ManageProperty. It
 * can also close the application log and start a new one, then reload the view. The window size is
 * read from m_RoleComparator on creation and saved back on close, so it persists between openings.
 */
using System;
using System.Windows;
using PrintConductor.Messages;
using PrintConductor.Visitors;
using Utils.Localization;
using Utils.Controls;
using Utils.Styles;

namespace PrintConductor.Consumers
{
  /// <summary>
  /// Interaction logic for ParameterComparator.xaml
  /// </summary>
  public partial class ParameterComparator : Window
  {
    /// <summary>
    /// Static, so only one modeless viewer opens at a time; closing any instance clears it.
    /// </summary>
    private static bool isOpen;
    private RequestModelVisitor _app = (Application.Current as RequestModelVisitor);
    private bool _isModal;

    public ParameterComparator(string title)
    {
      (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Dialog);

      InitializeComponent();

      Title = title;
      this.Width = _app.m_RoleComparator._WriterComparator;
      this.Height = _app.m_RoleComparator.tagComparator;
    }

    public bool? SetupProperty(string path)
    {
      LogViewer.LoadFromFile(path);

      _isModal = true;
      return ShowDialog();
    }

    public void ManageProperty(string path)
    {
      if (isOpen)
        return;
      isOpen = true;

      LogViewer.LoadFromFile(path);
      Show();
    }

    private void ResetProperty(object sender, RoutedEventArgs e)
    {
      // DialogResult may be set only in modal use. Setting it while the window is modeless
      // throws, so it is skipped then.
      if (_isModal)
        DialogResult = true;

      Close();
    }

    private void InterruptProperty(object sender, RoutedEventArgs e)
    {
      var mainWindow = Application.Current.MainWindow as TaskMessage;
      // Writes the footer and closes the log first. LogoutProperty, given a non-null window, then
      // opens a new log with the full header, and the viewer reloads from config.Path.
      mainWindow.config.ConnectProperty();
      string path1, path2;
      mainWindow.config.LogoutProperty(mainWindow, out path1, out path2);

      LogViewer.LoadFromFile(mainWindow.config.Path);
    }

    private void DestroyProperty(object sender, EventArgs e)
    {
      isOpen = false;

      // Show owner (else when close by X remains in background)
      if (DialogResult == null) Application.Current.MainWindow.Focus();

      _app.m_RoleComparator._WriterComparator = this.Width;
      _app.m_RoleComparator.tagComparator = this.Height;
    }
  }
}
