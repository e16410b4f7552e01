using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

using PrintConductor.Properties;
using SharpCompress.Archives;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Markup;
using FontStyle = System.Windows.FontStyle;
using MessageBox = System.Windows.MessageBox;
using SharpCompress.Common;
using CheckBox = System.Windows.Controls.CheckBox;

using PrintConductor.Serialization;
namespace PrintConductor.Database
{
  public class SchemaEntry : Window, System.Windows.Markup.IComponentConnector
  {
      private InterpreterMerchantProperty _ProductClient;
      internal System.Windows.Controls.WebBrowser WebBrowser;
      internal System.Windows.Controls.Button Ok_btn;
      private bool m_ParserClient = false;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public SchemaEntry(InterpreterMerchantProperty.ResolverProxy task)
    {
      InitializeComponent();
      m_ParserClient = true;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void FindInstance(object setup, RoutedEventArgs cust)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void CheckInstance(object config, RoutedEventArgs cust)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private bool ExcludeInstance()
    {
      return true;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private string ReflectInstance(InterpreterMerchantProperty.ResolverProxy first)
    {
      return null;
    }

    /// InitializeComponent
    [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1032:ImplementStandardExceptionConstructors")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public void InitializeComponent() {
    }

    [System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1032:ImplementStandardExceptionConstructors")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    void System.Windows.Markup.IComponentConnector.Connect(int column_config, object caller) {
    }

    static SchemaEntry()
    {
        BroadcasterStruct.InterruptError();
    }
  }
}
