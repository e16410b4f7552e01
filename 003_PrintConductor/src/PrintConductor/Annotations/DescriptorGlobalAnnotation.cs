using System.Collections.Generic;
using System.Net.Mail;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Documents;
using System.Runtime.CompilerServices;
using Utils;
using Utils.Controls;
using PrintConductor.Expressions;
using PrintConductor.Readers;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Windows.Markup;
using System.ComponentModel;

namespace PrintConductor.Annotations
{
	public class DescriptorGlobalAnnotation : Window, IComponentConnector
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public DescriptorGlobalAnnotation()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void UpdateControls()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool? SearchGlobal()
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void IncludeFiles_cbx_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void RemovePrintedItems_cbx_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Close_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendReport_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private Task<RC> SendReportAsync(string userName, string userEmail, string userMessage)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void FileList_view_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void InitializeComponent()
		{
		}

		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		void IComponentConnector.Connect(int connectionId, object target)
		{
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void FillFileList()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ShowFile(RequestResolver request)
		{
		}
		static DescriptorGlobalAnnotation()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		private readonly Info info;
		private readonly List<RequestResolver> requests;
		public int classVisitor;
		public int _IteratorVisitor;
		internal RowDefinition RemovePrintedItems_cbx_col;
		internal RowDefinition RemovePrintedItems_cbx_col_delim;
		internal BusyIndicator BusyIndicator_prg;
		internal CheckBox RemovePrintedItems_cbx;
		internal TextBox Name_edt;
		internal TextBox EMail_edt;
		internal TextBox Message_edt;
		internal CheckBox IncludeFiles_cbx;
		internal ListView FileList_view;
		internal Button SendReport_btn;
		private bool _contentLoaded;
	}
}
