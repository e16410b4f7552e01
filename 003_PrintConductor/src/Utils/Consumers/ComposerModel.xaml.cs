using PrintConductor;
using PrintConductor.Services;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices.ComTypes;
using System.Runtime.Versioning;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

namespace Utils.Consumers
{
    public class ComposerModel : Window, IComponentConnector
    {
        internal RichTextBox Text_edt;
        internal Button Cancel_btn;
        private string dispatcherModel;
        public PrintConductor.Services.Proxy stateModel;
        private bool _ConfigurationModel;
    	internal Button Ok_btn;
        private bool algoModel;

        static ComposerModel()
        {
            TestThreadConsumer.ConnectImporter();
        }

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public ComposerModel(string res)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void SetAuthentication(object spec, RoutedEventArgs cont)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void SetupAuthentication(object key, SizeChangedEventArgs second)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void CalcAuthentication(object item, EventArgs pred)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void FillAuthentication()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void LogoutAuthentication(object ident, RoutedEventArgs b)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void FlushAuthentication(object v, RoutedEventArgs vis)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)][GeneratedCode("PresentationBuildTasks", "4.0.0.0"), DebuggerNonUserCode]public void InitializeComponent()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)][DebuggerNonUserCode, EditorBrowsable(EditorBrowsableState.Never), GeneratedCode("PresentationBuildTasks", "4.0.0.0")]void IComponentConnector.Connect(int first, object col)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void PublishAuthentication(object reference, ExecutedRoutedEventArgs ivk)
    	{
    	}

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public bool ForgotAuthentication()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void CancelAuthentication(bool updateinstance)
        {
        }
    }
}
