using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using PrintConductor.Composer;
using PrintConductor.Serialization;
using Utils;
using Utils.Localization;

namespace PrintConductor.Properties
{
  public class ReponseMerchantProperty : Window, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector
  {
      private int _ConfigurationClient;
      private int m_BroadcasterClient;
      private int _ExpressionClient;
      private GridLength predicateClient;
      private GridLength m_WriterClient;
      private static string[] ruleClient;
      private static string[] issuerClient;
      private static ParamProxyWrapper[] watcherClient;
      internal TextBlock Text1_txt;
      internal TextBlock Text2_txt;
      internal Grid Persons_grd;
      internal Image Face_img;
      internal TextBlock Advice_txt;
      private bool m_SerializerClient;
    // INotifyPropertyChanged interface.
    public event PropertyChangedEventHandler PropertyChanged;

    protected virtual void OnPropertyChanged(string key)
    {
    }

    public string FaceSource
    {
      get { return null; }
    }

    public ReponseMerchantProperty()
    {
      InitializeComponent();
    }

    private void PushVal(object init, RoutedEventArgs caller)
    {
    }

    private void UpdateVal(object reference, RoutedEventArgs b)
    {
    }

    private void AddVal(object info, RoutedEventArgs connection)
    {
    }

    private void InitVal(object task, RoutedEventArgs col)
    {
    }

    private void CountVal(object reference, RoutedEventArgs attr)
    {
    }

    private void SetVal(int value)
    {
    }

    private void RevertVal()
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
    void System.Windows.Markup.IComponentConnector.Connect(int def_Y, object vis)
    {
    }

    static ReponseMerchantProperty()
    {
        BroadcasterStruct.InterruptError();
        if (BroadcasterStruct.CreateError(328)) {
            BroadcasterStruct.RateError();
            FieldStruct.ChangeTests();
            ruleClient = new string[] {Utils.Localization.T._(BroadcasterStruct.PostError(34962), ""), Utils.Localization.T._(BroadcasterStruct.PostError(35184), ""), Utils.Localization.T._(BroadcasterStruct.PostError(35512), ""), Utils.Localization.T._(BroadcasterStruct.PostError(35862), ""), Utils.Localization.T._(BroadcasterStruct.PostError(36206), ""), Utils.Localization.T._(BroadcasterStruct.PostError(36398), "")};
            issuerClient = new string[] {Utils.Localization.T._(BroadcasterStruct.PostError(36606), ""), Utils.Localization.T._(BroadcasterStruct.PostError(36826), ""), Utils.Localization.T._(BroadcasterStruct.PostError(37002), ""), Utils.Localization.T._(BroadcasterStruct.PostError(37258), ""), Utils.Localization.T._(BroadcasterStruct.PostError(37422), ""), Utils.Localization.T._(BroadcasterStruct.PostError(37610), "")};
            watcherClient = new ParamProxyWrapper[] {new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(37740), m_ImporterProxy = BroadcasterStruct.PostError(37790), _IteratorProxy = BroadcasterStruct.PostError(37846), m_SpecificationProxy = BroadcasterStruct.PostError(37852)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(37888), m_ImporterProxy = BroadcasterStruct.PostError(37934), _IteratorProxy = BroadcasterStruct.PostError(37992), m_SpecificationProxy = BroadcasterStruct.PostError(37998)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(38034), m_ImporterProxy = BroadcasterStruct.PostError(38106), _IteratorProxy = BroadcasterStruct.PostError(38222), m_SpecificationProxy = BroadcasterStruct.PostError(38506)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(38542), m_ImporterProxy = BroadcasterStruct.PostError(38602), _IteratorProxy = BroadcasterStruct.PostError(38674), m_SpecificationProxy = BroadcasterStruct.PostError(39048)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(39084), m_ImporterProxy = BroadcasterStruct.PostError(39140), _IteratorProxy = BroadcasterStruct.PostError(39218), m_SpecificationProxy = BroadcasterStruct.PostError(39584)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(39620), m_ImporterProxy = BroadcasterStruct.PostError(39688), _IteratorProxy = BroadcasterStruct.PostError(39736), m_SpecificationProxy = BroadcasterStruct.PostError(40106)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(40142), m_ImporterProxy = BroadcasterStruct.PostError(40218), _IteratorProxy = BroadcasterStruct.PostError(40342), m_SpecificationProxy = BroadcasterStruct.PostError(40592)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(40628), m_ImporterProxy = BroadcasterStruct.PostError(40694), _IteratorProxy = BroadcasterStruct.PostError(40748), m_SpecificationProxy = BroadcasterStruct.PostError(41026)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(41062), m_ImporterProxy = BroadcasterStruct.PostError(41120), _IteratorProxy = BroadcasterStruct.PostError(41186), m_SpecificationProxy = BroadcasterStruct.PostError(41498)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(41534), m_ImporterProxy = BroadcasterStruct.PostError(41590), _IteratorProxy = BroadcasterStruct.PostError(41664), m_SpecificationProxy = BroadcasterStruct.PostError(41920)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(41956), m_ImporterProxy = BroadcasterStruct.PostError(42018), _IteratorProxy = BroadcasterStruct.PostError(42094), m_SpecificationProxy = BroadcasterStruct.PostError(42214)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(42250), m_ImporterProxy = BroadcasterStruct.PostError(42314), _IteratorProxy = BroadcasterStruct.PostError(42386), m_SpecificationProxy = BroadcasterStruct.PostError(42500)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(42536), m_ImporterProxy = BroadcasterStruct.PostError(42596), _IteratorProxy = BroadcasterStruct.PostError(42680), m_SpecificationProxy = BroadcasterStruct.PostError(42828)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(42864), m_ImporterProxy = BroadcasterStruct.PostError(42930), _IteratorProxy = BroadcasterStruct.PostError(43022), m_SpecificationProxy = BroadcasterStruct.PostError(43222)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(43258), m_ImporterProxy = BroadcasterStruct.PostError(43318), _IteratorProxy = BroadcasterStruct.PostError(43354), m_SpecificationProxy = BroadcasterStruct.PostError(44214)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(44250), m_ImporterProxy = BroadcasterStruct.PostError(44306), _IteratorProxy = BroadcasterStruct.PostError(44352), m_SpecificationProxy = BroadcasterStruct.PostError(44736)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(44772), m_ImporterProxy = BroadcasterStruct.PostError(44824), _IteratorProxy = BroadcasterStruct.PostError(44924), m_SpecificationProxy = BroadcasterStruct.PostError(45234)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(45270), m_ImporterProxy = BroadcasterStruct.PostError(45312), _IteratorProxy = BroadcasterStruct.PostError(45432), m_SpecificationProxy = BroadcasterStruct.PostError(45648)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(45684), m_ImporterProxy = BroadcasterStruct.PostError(45740), _IteratorProxy = BroadcasterStruct.PostError(45786), m_SpecificationProxy = BroadcasterStruct.PostError(45992)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(46028), m_ImporterProxy = BroadcasterStruct.PostError(46072), _IteratorProxy = BroadcasterStruct.PostError(46106), m_SpecificationProxy = BroadcasterStruct.PostError(46344)}, new ParamProxyWrapper() {_SetterProxy = BroadcasterStruct.PostError(46380), m_ImporterProxy = BroadcasterStruct.PostError(46438), _IteratorProxy = BroadcasterStruct.PostError(46538), m_SpecificationProxy = BroadcasterStruct.PostError(46712)}};
        }
    }
    private string ValidateInstance()
    {
      return null;
    }

    private class ParamProxyWrapper
    {
      public string _SetterProxy;
      public string m_ImporterProxy;
      public string _IteratorProxy;
      public string m_SpecificationProxy;

      public ParamProxyWrapper()
      {
      }

      static ParamProxyWrapper()
      {
          BroadcasterStruct.InterruptError();
      }
    }
  }
}
