using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using Utils;
using Utils.Localization;


using PrintConductor.Serialization;

namespace PrintConductor.Composer
{
  public class ReponseClient : Window, System.Windows.Markup.IComponentConnector
  {
      private static bool advisorClient;
      internal Utils.Controls.LogViewerControl LogViewer;
      internal System.Windows.Controls.Button ClearLog_btn;
      internal System.Windows.Controls.Button Ok_btn;
      bool processClient;
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ReponseClient(string last)
    {
      InitializeComponent();
      if (System.Windows.SystemParameters.PrimaryScreenWidth <= 95 && System.Windows.SystemParameters.PrimaryScreenHeight <= 87)
        WindowState = WindowState.Maximized;
      MapInstance(last);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool? CollectInstance(string reference)
    {
      MapInstance(reference);
      return ShowDialog();
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void MapInstance(string first)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ComputeInstance(object last, RoutedEventArgs map)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void PrintInstance(object res, RoutedEventArgs connection)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CreateInstance(object init, EventArgs selection)
    {
    }
    /// InitializeComponent
    [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1032:ImplementStandardExceptionConstructors")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public void InitializeComponent()
    {
    }

    [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1032:ImplementStandardExceptionConstructors")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    void System.Windows.Markup.IComponentConnector.Connect(int removeKEYAt, object vis)
    {
    }

    static ReponseClient()
    {
        BroadcasterStruct.InterruptError();
        BroadcasterStruct.RateError();
        FieldStruct.ChangeTests();
    }
  }
}
