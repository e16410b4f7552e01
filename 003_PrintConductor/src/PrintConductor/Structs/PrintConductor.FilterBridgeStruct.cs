using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Utils;

using PrintConductor.Properties;
using PrintConductor.Serialization;

namespace PrintConductor.Structs
{
  public class FilterBridgeStruct : Window, System.Windows.Markup.IComponentConnector
  {
      private InterpreterMerchantProperty printerClient;
      public int m_DispatcherClient;
      public TimeSpan codeClient;
    
      internal List<Tuple<string, FileType, int>> _RegistryClient;
      internal List<Tuple<string, ERetcode>> _AttrClient;
      internal TextBlock Text_txt;
      internal CheckBox RemovePrintedItems_cbx;
      bool _InitializerClient = false;
    /// FilterBridgeStruct.
    [MethodImpl(MethodImplOptions.NoInlining)]
    public FilterBridgeStruct()
    {
      InitializeComponent();
      DataContext = this;
    }

    /// Test.
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void TestInstance(object setup, RoutedEventArgs cust)
    {
    }

    /// New.
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool? NewInstance()
    {
      return null;
    }

    /// Calc.
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void CalcInstance(object def, RoutedEventArgs reg)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void IncludeInstance(object def, RoutedEventArgs pol)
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
    void System.Windows.Markup.IComponentConnector.Connect(int remove_KEYAt, object cont)
    {
    }

    static FilterBridgeStruct()
    {
        BroadcasterStruct.InterruptError();
    }
  }
}
