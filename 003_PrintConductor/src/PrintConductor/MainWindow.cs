using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using SharpCompress.Archives;
using SharpCompress.Archives.Rar;
using SharpCompress.Archives.Zip;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using Microsoft.Win32;
using System.Windows.Threading;
using Application = System.Windows.Application;

namespace PrintConductor
{
	/// <summary>
	/// MainWindow.xaml の相互作用ロジック
	/// </summary>
	public partial class MainWindow : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector {

		[MethodImpl(MethodImplOptions.NoInlining)]
		Int32 GetFileIndex<TItem>(FileEntry entry)
		{
			return FileList.Items.IndexOf(entry);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void RemoveFileEntry(FileEntry entry)
		{
			files.Remove(entry);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void RefreshState()
		{
			NotifyAllPropertiesChanged();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void StartCheckForUpdates()
		{
			CheckForUpdates();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void SetDialogStyle(Window window)
		{
			app.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void ApplyDialogStyle(Window window)
		{
			app.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static String GetCannotPrintText(Int32 count)
		{
			return (count>1) ? String.Format(T._("印刷できません"), count) : String.Format(T._("印刷できません"), count);
		}

		//////////////////////////////////////////////////////////////
		#region Misc

		[MethodImpl(MethodImplOptions.NoInlining)]
		void UpdateBtnSize(IconButton btn)
		{
			Int32 size = IsShortView ? 112 : 144;
			btn.Width   = size;
			btn.Height  = size;
			btn.IconLocation   = IsShortView ? IconButton.Location.Free : IconButton.Location.Top;
			btn.VerticalIconAlignment   = IsShortView ? VerticalAlignment.Center : VerticalAlignment.Top;
			if (btn.Tag == null) {
				btn.Tag   = btn.IconMargin;
			}
			btn.IconMargin   = IsShortView ? new Thickness(0, 0, 0, 0) : (Thickness)btn.Tag;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		void UpdateBtnText(IconButton ctrl, String source)
		{
			ctrl.Content = IsShortView ? "" : source._();

			ctrl.Padding = IsShortView ? new Thickness(0,0,0,0) : new Thickness(0,0,8,0);
			ctrl.SetBinding(IconButton.ContentProperty, new LocExtension((string)ctrl.Content));
		}
		#endregion

		class CheckCase
		{
			public string hashStr, hashStrKey;
			public string hashStr2;
			public bool found;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public CheckCase(string name, string subKey, string valueName)
			{
				hashStr = name;
				try{
					found = Registry.GetValue(Registry.CurrentUser + subKey, valueName, 0) != null;
				}catch{
					found = false;
				}
			}
		}

		public class LoadingFilesInfo
		{
			public int total_Files;
			public int success_Files;
			public int fail_Files;
			public int duplicate_Files;
			public int disabled_Files;

			public int notSupported_FilesCount;
			public int notInstalledApp_FilesCount;
			public bool upgradeOffice2007;

			public List<string> notFound_Files;
			public List<string> otherErrorLoaded_Files;

			public List<string> notSupported_Exts;
			public List<string> notSupported_Files;

			public List<string> notInstalledApp_Files;
			public List<Tuple<string,AppId>> notInstalledApp_Exts;

			public HashSet<string> notSupported_Exts0;
			public HashSet<Tuple<string,AppId>> notInstalledApp_Exts0;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public void Prepare()
			{
				notSupported_Exts = notSupported_Exts0.ToList();
				notInstalledApp_Exts = notInstalledApp_Exts0.ToList();

				AppsInfo.AppItemInfo appInfo = (Application.Current.MainWindow as MainWindow).printProcessor.appInfo.GetAppInfo(AppId.Word);
				upgradeOffice2007 = (appInfo != null && appInfo.servicePack < 2);

			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public LoadingFilesInfo()
			{
				notFound_Files = new List<string>();
				otherErrorLoaded_Files = new List<string>();

				notSupported_Exts = new List<string>();
				notSupported_Files = new List<string>();

				notInstalledApp_Files = new List<string>();
				notInstalledApp_Exts = new List<Tuple<string,AppId>>();

				notSupported_Exts0 = new HashSet<string>();
				notInstalledApp_Exts0 = new HashSet<Tuple<string,AppId>>();
			}
		}

		public class ReportPageHTML_MacrosExpander : MacrosExpander
		{
			public string GlobalText { get; set; }
			public string PrintedDocumentsList { get; set; }

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ReportPageHTML_MacrosExpander()
			{
				GlobalText = "";
				PrintedDocumentsList = "";
				OnMacro = ExpandMacro;
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			string ExpandMacro(string name, string arg)
			{
				switch(name.ToLowerInvariant()){
				case "global_text":
					return GlobalText;

				case "color_of_free_counterfeit_license_about_order":
					return String.Format(T._("Lizenzen von {0} sind inklusive."), App.Name);

				case "doc_list":
					return PrintedDocumentsList;

				case "free_counterfeit_license_about_order":
					return String.Format(T._("Wenn Sie keine Lizenzen kaufen wollen, können Sie auch {0} ({1}) anstatt eine Lösung, um das Kaufen oder das Löschen der Seiten zu vermeiden."),
						App.Name,
						"Dies gilt nur für dieses Modell.",
						App.GetOrderLink());
				}

				return null;
			}
		}

		private partial class ColumnComparer : IComparer
		{
			private readonly string propertyName;
			public ListSortDirection direction;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ColumnComparer(string propertyName, ListSortDirection direction)
			{
				this.propertyName = propertyName;
				this.direction = direction;
			}
		}
	}
}
