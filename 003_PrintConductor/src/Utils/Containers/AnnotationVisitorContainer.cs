using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Utils.Queues;
using PrintConductor.Readers;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using System.Windows.Markup;
using System.CodeDom;

namespace Utils.Containers
{
	public class AnnotationVisitorContainer : Window, IComponentConnector
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public AnnotationVisitorContainer(ConfigurationImporter importer)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		public void InitializeComponent()
		{
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		[DebuggerNonUserCode]
		void IComponentConnector.Connect(int connectionId, object target)
		{
		}

		static AnnotationVisitorContainer()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		private readonly Info info;
		internal WebBrowser WebBrowser;
		internal Button Ok_btn;
		private bool _contentLoaded;
	}
}
