using Microsoft.Win32;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.Versioning;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using System.Xml.Serialization;
using Utils;
using Utils.Consumers;
using Utils.Controls;

namespace Utils.Common
{
    public class ReaderModel : Window, IComponentConnector
    {
        private PropertyItemList _IndexerModel;
        private PropertyItemList _BridgeModel;
        internal BusyIndicator BusyIndicator_prg;
        internal Button ContactSupport_btn;
        private bool creatorModel;
        internal Utils.Controls.PropertyGrid Pg_pg;
        internal TextBox Text_edt;
        internal Button Cancel_btn;
        internal Button Ok_btn;
        internal Button ResetToDefault_btn;
        private bool merchantModel;
        private string containerModel;
        private bool m_MethodModel;

        static ReaderModel()
        {
            TestThreadConsumer.ConnectImporter();
        }

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public bool CountContext()
    	{
    		return true;
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void QueryContext(bool isfirst)
    	{
    	}

    	public bool Failed
    	{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]get
            {
                return true;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private set
            {
            }
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public string FindContext()
    	{
    		return default(string);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void SearchContext(string config)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public ReaderModel(PropertyItemList setup, PropertyItemList result)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public IniFile SortAuthentication()
    	{
    		return default(IniFile);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void RegisterAuthentication(object config, RoutedEventArgs ivk)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void RevertAuthentication()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void CollectContext(object param, RoutedEventArgs cfg)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void CheckContext(object ident, RoutedEventArgs reg)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void ViewContext(object spec, RoutedEventArgs selection)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void ConnectContext(object first, RoutedEventArgs attr)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)][GeneratedCode("PresentationBuildTasks", "4.0.0.0"), DebuggerNonUserCode]public void InitializeComponent()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)][DebuggerNonUserCode, EditorBrowsable(EditorBrowsableState.Never), GeneratedCode("PresentationBuildTasks", "4.0.0.0")]void IComponentConnector.Connect(int idxconfig, object vis)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void EnableContext()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void GetContext()
    	{
    	}
    }
}
