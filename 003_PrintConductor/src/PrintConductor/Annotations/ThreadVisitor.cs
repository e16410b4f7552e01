using System;
using System.Windows;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Markup;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using PrintConductor.Readers;

namespace PrintConductor.Annotations
{
	public class ThreadVisitor : Window, IComponentConnector
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public ThreadVisitor()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool? ManageGlobal()
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Cancel_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		public void InitializeComponent()
		{
		}

		[DebuggerNonUserCode]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[MethodImpl(MethodImplOptions.NoInlining)]
		void IComponentConnector.Connect(int connectionId, object target)
		{
		}

		static ThreadVisitor()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		private Info info;
		public int m_DispatcherVisitor;
		public TimeSpan _PageVisitor;
		internal CheckBox RemovePrintedItems_cbx;
		private bool _contentLoaded;
	}
}
