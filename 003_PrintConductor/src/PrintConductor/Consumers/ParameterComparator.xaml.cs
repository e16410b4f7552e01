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
    /// This static flag allows only one modeless viewer at a time across all instances.
    /// </summary>
    private static bool initializerComparator;
    private RequestModelVisitor _AttrComparator = (Application.Current as RequestModelVisitor);
    private bool _ModalComparator;

    public ParameterComparator(string v)
    {
      (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Dialog);

      InitializeComponent();

      Title = v;
      // The size is restored from the saved setting and written back when the window closes.
      this.Width = _AttrComparator.m_RoleComparator._WriterComparator;
      this.Height = _AttrComparator.m_RoleComparator.tagComparator;
    }

    public bool? SetupProperty(string res)
    {
      LogViewer.LoadFromFile(res);

      _ModalComparator = true;
      return ShowDialog();
    }

    public void ManageProperty(string asset)
    {
      if (initializerComparator)
        return;
      // The flag is set before showing, so a repeated call returns early.
      initializerComparator = true;

      LogViewer.LoadFromFile(asset);
      Show();
    }

    private void ResetProperty(object sender, RoutedEventArgs e)
    {
      // DialogResult may be set only in modal use. Setting it while the window is modeless
      // throws, so it is skipped then.
      if (_ModalComparator)
        DialogResult = true;

      Close();
    }

    private void InterruptProperty(object sender, RoutedEventArgs e)
    {
      var app = Application.Current.MainWindow as TaskMessage;
      // The current log is closed and a new log is opened. The view is then reloaded from the new
      // path.
      app.config.ConnectProperty();
      string selection, tag;
      app.config.LogoutProperty(app, out selection, out tag);

      LogViewer.LoadFromFile(app.config.Path);
    }

    private void DestroyProperty(object sender, EventArgs e)
    {
      // Resetting the flag lets ManageProperty open a viewer again.
      initializerComparator = false;

      // Show owner (else when close by X remains in background)
      if (DialogResult == null) Application.Current.MainWindow.Focus();

      _AttrComparator.m_RoleComparator._WriterComparator = this.Width;
      _AttrComparator.m_RoleComparator.tagComparator = this.Height;
    }
  }
}
