using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Utils.Bridges;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using System.CodeDom.Compiler;
using System.CodeDom;
using System.Windows.Markup;

namespace PrintConductor.Database
{
	public class CreatorInvocationEntry : Window, IComponentConnector
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public CreatorInvocationEntry(string value, bool option)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool? PushGlobal(string value)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SelectGlobal(string value)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void LoadLog()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ClearLog0_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ExportLogFiles_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void RefreshLog_btn_Click(object sender, RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Window_KeyDown(object sender, KeyEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void LevelFilter_cbx_Changed(object sender, EventArgs e)
		{
		}

		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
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
		private void ApplyLevelFilter()
		{
		}
		static CreatorInvocationEntry()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		private Utils.Bridges.MapSerializerBridge logSource;
		private static bool isOpen;
		internal RowDefinition UpperToolbar_row;
		internal Utils.Controls.IconButton ClearLog0_btn;
		internal Utils.Controls.IconButton ExportLogFiles_btn;
		internal Utils.Controls.IconButton RefreshLog_btn;
		internal Utils.Controls.MultiSelectComboBox LevelFilter_cbx;
		internal Utils.Controls.LogViewerControl LogViewer_Control;
		private bool _contentLoaded;
	}
}
