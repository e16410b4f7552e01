using PrintConductor.Common;
using PrintConductor.Roles;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Net.Mail;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Utils;

namespace PrintConductor.Rules {
    
    
    /// <summary>
    /// InstancePredicateRule
    /// </summary>
    public class InstancePredicateRule : System.Windows.Window, System.Windows.Markup.IComponentConnector {
        
        
        #region Fields
        
        private Reponse decoratorStatus;
        
        public int m_ServiceStatus;
        
        public int iteratorStatus;
        
        internal System.Windows.Controls.TextBlock Text1_txt;
        
        internal System.Windows.Controls.CheckBox RemovePrintedItems_cbx;
        
        internal System.Windows.Controls.TextBlock Text2_txt;
        
        internal System.Windows.Controls.TextBox EMail_edt;
        
        internal System.Windows.Controls.Button SendReport_btn;
        
        private bool _contentLoaded;

        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public InstancePredicateRule() {
            this.InitializeComponent();
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PushDic(object res, System.Windows.RoutedEventArgs map) {
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public System.Nullable<bool> ExcludeDic() {
            var _res = this.ShowDialog();
            return _res;
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ConnectDic(object last, System.Windows.Controls.TextChangedEventArgs cfg) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CustomizeDic(object key, System.Windows.RoutedEventArgs cfg) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ResolveDic(object reference, System.Windows.RoutedEventArgs cont) {
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void VisitDic(object value, System.Windows.RoutedEventArgs map) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private Utils.RC RateDic(string item, string vis) {
            return default(Utils.RC);
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent() {
#line 1 "..\..\..\Rules\InstancePredicateRule.xaml"
            System.Windows.Application.LoadComponent(this, new System.Uri("/PrintConductor;component/rules/instancepredicaterule.xaml", System.UriKind.Relative));
            
#line default
#line hidden
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int key, object ivk) {
            switch (key) {
                case 1:
                    this.Text1_txt = ((System.Windows.Controls.TextBlock)(ivk));
                    return;
                case 2:
                    this.RemovePrintedItems_cbx = ((System.Windows.Controls.CheckBox)(ivk));
                    return;
                case 3:
                    this.Text2_txt = ((System.Windows.Controls.TextBlock)(ivk));
                    return;
                case 4:
                    this.EMail_edt = ((System.Windows.Controls.TextBox)(ivk));
                    return;
                case 5:
                    this.SendReport_btn = ((System.Windows.Controls.Button)(ivk));
                    return;
            }
            this._contentLoaded = true;
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static InstancePredicateRule() {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
        #endregion
    }
}
