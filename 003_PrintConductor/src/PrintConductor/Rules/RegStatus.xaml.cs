using PrintConductor.Common;
using PrintConductor.Roles;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace PrintConductor.Rules {
    
    
    /// <summary>
    /// RegStatus
    /// </summary>
    public class RegStatus : System.Windows.Window, System.Windows.Markup.IComponentConnector {
        
        
        #region Fields
        
        private Reponse tokenStatus;
        
        public int baseStatus;
        
        public System.TimeSpan m_BridgeStatus;
        
        internal System.Windows.Controls.TextBlock Text_txt;
        
        internal System.Windows.Controls.CheckBox RemovePrintedItems_cbx;
        
        private bool _contentLoaded;

        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public RegStatus() {
            this.InitializeComponent();
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void StartDic(object value, System.Windows.RoutedEventArgs cont) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public System.Nullable<bool> InvokeDic() {
            var _redis = this.ShowDialog();
            return _redis;
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CancelDic(object task, System.Windows.RoutedEventArgs cont) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InstantiateDic(object asset, System.Windows.RoutedEventArgs cfg) {
        }

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void InitializeComponent() {
#line 1 "..\..\..\Rules\RegistrationDialog.xaml"
            System.Windows.Application.LoadComponent(this, new System.Uri("/PrintConductor;component/rules/registrationdialog.xaml", System.UriKind.Relative));
            
#line default
#line hidden
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int sizereference, object vis) {
            switch (sizereference) {
                case 1:
                    this.Text_txt = ((System.Windows.Controls.TextBlock)(vis));
                    return;
                case 2:
                    this.RemovePrintedItems_cbx = ((System.Windows.Controls.CheckBox)(vis));
                    return;
            }
            this._contentLoaded = true;
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static RegStatus() {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
        #endregion
    }
}
