using PrintConductor.Printing.V477;
using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using System.Windows.Markup;
using PrintConductor.Collections;
using PrintConductor.Visitors;
using Utils;
using Utils.Bootstrap;
using Utils.Styles;
using Utils.Helpers.Reflection;
using Utils.Synchronization;
using Utils.IO;
using Utils.Fonts;
using Utils.Mapping;
using PrintConductor.Io;
using System.Reactive.Linq;
using Utils.Itinerary;
using Utils.DG;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Design;
using Utils.APToolbar;
using Printing;
using Win32;
using Utils.Events;
using Utils.Pages;
using Utils.Controls;
using Utils.Helpers;
using Utils.InSystem;
using Utils.Windows;
using Utils.ModelCoord;
using Utils.Helpers.Win32;
using Utils.Collector;
using Utils.UI;
using Utils.FileCopier;
using Utils.FileCopier.Models;
using Utils.Helpers.Diffs.Models;
using Utils.Helpers.Diffs;
using Utils.Validation;
using Utils.Bridges;

using PrintConductor;
using PrintConductor.Exporters;
using PrintConductor.Factories;
using PrintConductor.App;
using PrintConductor.Structs;
using PrintConductor.Resolver;
using PrintConductor.Expressions;
using Microsoft.Win32.TaskScheduler;

namespace Utils.Bridges {
	public class MapSerializerBridge : System.Windows.Application {

		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string DestroyGlobal(int indexOf_param = 12, int bY = 0, bool istemplate = true) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string ReflectGlobal(string init) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string ExcludeGlobal(string first, string col) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static string CancelGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string MapGlobal(string ident, string ivk) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string ForgotGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string ResetGlobal(string config) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string IncludeGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string ValidateGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string InsertGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string FlushGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string AssetGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string StopGlobal(string first) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string CollectGlobal(string spec) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string RegisterGlobal(string last, string visitor) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string UpdateGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string DeleteGlobal(string info) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string NewGlobal(string v) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string CalcGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName()]
		internal bool FindGlobal() {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Security.SecurityCritical()]
		[System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
		private void LoginGlobal(object task, System.UnhandledExceptionEventArgs map) {}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void AwakeGlobal(object def, System.Windows.StartupEventArgs selection) {}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void PatchGlobal(System.Windows.Window first, Utils.Styles.WindowChrome_Style.WindowKind caller) {}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static PrintConductor.Readers.Info RemoveGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool ConnectGlobal(string asset, bool isconnection, out string res) {
			res = null;
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal bool VisitGlobal(string asset, bool havepred, out string util) {
			util = null;
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
		[System.Diagnostics.DebuggerNonUserCode()]
		public void PrintGlobal() {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.STAThreadAttribute()]
		[System.Diagnostics.DebuggerNonUserCode()]
		[System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
		public static void CountGlobal() {
			MapSerializerBridge app = new MapSerializerBridge();
			app.PrintGlobal();
			app.Run();
		}

		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public MapSerializerBridge() {
		}

		static MapSerializerBridge() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		internal const string Name = "Print Conductor";
		internal Win32.SingleAppInstance visitorRule;
		internal List<string> ruleRule;
		internal string m_ImporterRule;
		internal string m_HelperRule;
		internal FieldSchemaVisitor m_ProxyRule;
		internal BroadcasterValueStructBuilder candidateRule;
		private bool _CollectionRule;
	}
}
