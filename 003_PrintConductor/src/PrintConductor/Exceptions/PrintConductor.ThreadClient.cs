using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Utils;

using PrintConductor.Properties;
using PrintConductor.Serialization;

namespace PrintConductor.Exceptions
{
  public class ThreadClient : Window, System.Windows.Markup.IComponentConnector
  {
      private InterpreterMerchantProperty identifierClient;
      public int observerClient;
      public int m_PropertyClient;
    
      internal List<Tuple<string, FileType, int>> m_AccountClient;
      internal List<Tuple<string, ERetcode>> interpreterClient;
      internal TextBlock Text1_txt;
      internal CheckBox RemovePrintedItems_cbx;
      internal TextBlock Text2_txt;
      internal TextBox EMail_edt;
      internal Button SendReport_btn;
      bool dicClient;
    /// ThreadClient.
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ThreadClient()
    {
      InitializeComponent();
      DataContext = this;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void DestroyInstance(object value, RoutedEventArgs token)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool? StopInstance()
    {
      return null;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void GetInstance(object item, TextChangedEventArgs ivk)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void CompareInstance(object i, RoutedEventArgs visitor)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void DisableInstance(object key, RoutedEventArgs pol)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void CallInstance(object info, RoutedEventArgs ord)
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
    void System.Windows.Markup.IComponentConnector.Connect(int task_max, object vis)
    {
    }

    static ThreadClient()
    {
        BroadcasterStruct.InterruptError();
    }
  }
}
