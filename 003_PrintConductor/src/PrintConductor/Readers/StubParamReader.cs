/*
 * Holds two readonly integers, a logger, a string and a public string field, with instance methods
 * that return fixed results without touching that state. Its bool methods return true, its string
 * methods return null, and methods with out parameters set them to null or false before returning
 * true. The static constructor calls IssuerHelperRecord.RunProperty once before the type is first
 * used.
 */
using Leadtools;
using Microsoft.Win32;
using PrintConductor.Collections;
using PrintConductor.Components;
using PrintConductor.Exporters;
using PrintConductor.Factories;
using PrintConductor.Imposition;
using PrintConductor.Io;
using PrintConductor.Mapping;
using PrintConductor.Windows;
using Utils;
using Utils.Files;
using Utils.Handlers;
using Utils.Windows;
using PrintConductor.Providers;
using PrintConductor.Services;
using Utils.APToolbar;
using CommandManagerSample.Controls;
using Utils.Styles;
using DirectoryListing;
using Utils.Helpers.Xml;
using System.IO.MemoryMappedFiles;
using Utils.Mapping;
using Utils.Annotation;
using Utils.Helpers.Ops;
using Utils.History;
using System.ComponentModel.Design;
using PrintConductor.Windows.Components;
using Utils.Helpers.Rb;

namespace PrintConductor.Readers {
	public class StubParamReader {

		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public StubParamReader(int row_i, int idxresult) {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName()]
		public bool WritePolicy() {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void Clear() {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool CountPolicy(string v, string b, XmlLogger role) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool FindPolicy() {
			return true;
		}
		/// <summary>
		/// Both outputs come back empty: key is null and selection has no value (HasValue is
		/// false), even though the method returns true, so a caller must test selection before
		/// reading .Value.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool InvokePolicy(out string key, out decimal? selection) {
			key = null;
			selection = null;
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool DisablePolicy() {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string TestPolicy(string reference) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string ChangePolicy(string instance, string tagPath) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string InterruptPolicy(string setup, string tagPath) {
			return null;
		}
		/// <summary>
		/// A true result comes with task2 false and newVersionString null, so success does not
		/// imply that a version string is present.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool InitPolicy(string res, string cust, XmlLogger proc, out bool task2, out string newVersionString) {
			task2 = false;
			newVersionString = null;
			return true;
		}

		static StubParamReader() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		/// <summary>
		/// Readonly, so it can be assigned only in a constructor or initializer; the shown
		/// constructor assigns neither, leaving it 0.
		/// </summary>
		private readonly int identifierRule;

		private readonly int objectRule;

		private XmlLogger threadRule;

		private string serviceRule;

		/// <summary>
		/// Public and mutable, so any code holding the instance can overwrite it at any time.
		/// </summary>
		public string _DispatcherRule;
	}
}
