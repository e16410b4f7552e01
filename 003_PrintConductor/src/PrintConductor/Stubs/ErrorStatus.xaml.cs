using PrintConductor.Common;
using PrintConductor.Properties;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Utils;
using Utils.Controls;

namespace PrintConductor.Stubs {
    
    
    /// <summary>
    /// ErrorStatus
    /// </summary>
    public class ErrorStatus : System.Windows.Window, System.Windows.Markup.IComponentConnector {
        
        
        #region Fields

        private PrintConductor.Rules.SetterPredicateRule m_TemplateStatus;
        
        private static bool m_IndexerStatus = false;
        
        internal Utils.Controls.LogViewerControl LogViewer;
        
        internal System.Windows.Controls.Button ClearLog_btn;
        
        internal System.Windows.Controls.Button Ok_btn;
        
        private bool _contentLoaded;

        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ErrorStatus(string res) {
            this.InitializeComponent();
            this.Loaded += new System.Windows.RoutedEventHandler(this.PatchDic);

            this.LogViewer.Text = res;
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public System.Nullable<bool> StopDic(string param) {
            return this.ShowDialog();
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void CalcDic(string instance) {
        }
        

        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PostDic(object value, System.Windows.RoutedEventArgs map) {
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ViewDic(object item, System.Windows.RoutedEventArgs b) {
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PatchDic(object config, System.EventArgs visitor) {
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent() {
#line 1 "..\..\..\Stubs\ErrorDialog.xaml"
            System.Windows.Application.LoadComponent(this, new System.Uri("/PrintConductor;component/stubs/errordialog.xaml", System.UriKind.Relative));
            
#line default
#line hidden
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int start_last, object token) {
            switch (start_last) {
                case 1:
                    this.LogViewer = ((Utils.Controls.LogViewerControl)(token));
                    return;
                case 2:
                    this.ClearLog_btn = ((System.Windows.Controls.Button)(token));
                    return;
                case 3:
                    this.Ok_btn = ((System.Windows.Controls.Button)(token));
                    return;
            }
            this._contentLoaded = true;
        }
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static ErrorStatus() {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
        #endregion
    }
}
