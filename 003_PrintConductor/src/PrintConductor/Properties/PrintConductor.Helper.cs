using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using PrintConductor.Serialization;

namespace PrintConductor.Properties
{
  public class HelperClient : Window, System.Windows.Markup.IComponentConnector
  {
      private string m_QueueClient;
      internal TextBlock Text_txt;
      internal Button GetItNow_btn;
      bool _RequestClient;
    public HelperClient()
    {
      InitializeComponent();
    }

    private void RemoveInstance(object sender, RoutedEventArgs visitor)
    {
    }

    public bool? ViewInstance(string ident)
    {
      Text_txt.Text = ident;
      return ShowDialog();
    }

    private void DeleteInstance(object init, RoutedEventArgs second)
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
    void System.Windows.Markup.IComponentConnector.Connect(int def, object pol)
    {
    }

    static HelperClient()
    {
        BroadcasterStruct.InterruptError();
    }
  }
}
