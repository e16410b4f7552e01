/*
 * Shows a log file in a dialog whose level filter and search box reload the view on demand. A
 * window can open modally with CountInstance or modelessly with FindInstance. The static isOpen
 * flag lets only one modeless window open through FindInstance at a time, and AssetValue clears it
 * again when the window closes. Every reload goes through RevertInstance, which reads the path
 * remembered at open time or, if none was given, the application logger's file. Window size is
 * read from the application settings when the window is built and written back when it closes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using PrintConductor.Schemes;
using PrintConductor.Structs;

namespace PrintConductor.Common
{
	//--------------------------------------------------------------------------
	public partial class ExpressionStrategy : Window
	{
		/// <summary>
		/// Log viewer dialog. When viewOnly is true the toolbar row is collapsed and the viewer
		/// header hidden, leaving a read-only view of the given log.
		/// </summary>
		public ExpressionStrategy(string title, bool viewOnly)
		{
			(Application.Current as IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
			InitializeComponent();

			Title  = title;
			// Size comes from the application settings that AssetValue writes on close, so the
			// window reopens at its last size.
			Width  = app._InvocationStrategy._StatusImporter;
			Height = app._InvocationStrategy.methodImporter;

			if (viewOnly)
			{
				// A zero-height row collapses the toolbar, so the filter, search and log actions
				// are out of reach in view-only mode.
				UpperToolbar_row.Height = new GridLength(0);
				LogViewer_Control.ShowHeader = false;
			}

			LogViewer_Control.HideTabControl();
			LogTextSearch_btn.OnClearTextBtnClicked = PushValue;
			// Each key must match a case in PatchValue's switch; a key with no matching case is
			// listed but has no effect on the filter.
			LevelFilter_cbx.ItemsSource = new Dictionary<string, object>
				{
					{ "Info"         , "Info"          },
					{ "Success"      , "Success"       },
					{ "Detail"       , "Detail"        },
					{ "Warning"      , "Warning"       },
					{ "Error"        , "Error"         },
					{ "Fatal"        , "Fatal"         },
					{ "Debug"        , "Debug"         },
					{ "Job ok"       , "Job ok"        },
					{ "Job error"    , "Job error"     },
					{ "Job incomplete", "Job incomplete" },
					{ "Trace"        , "Trace"         }
				};

			// A separate copy of the source dictionary selects every level at start; changing the
			// selection then leaves the item list unchanged.
			LevelFilter_cbx.SelectedItems = new Dictionary<string, object>(((Dictionary<string, object>)LevelFilter_cbx.ItemsSource));
		}

		//----------------------------------------------------------------------
		public bool? CountInstance(string path)
		{
			// The path is stored before loading so that later filter and search reloads reread
			// this same file.
			loadedPath = path;
			LogViewer_Control.LoadFromFile(path);
			return this.ShowDialog();
		}

		//----------------------------------------------------------------------
		public void FindInstance(string path)
		{
			// check state of singleton
			if (isOpen == true) return;

			// The flag is static, so it is shared by every instance and is cleared only in
			// AssetValue.
			isOpen = true;
			loadedPath = path;
			LogViewer_Control.LoadFromFile(path);
			this.Show();
		}

		//----------------------------------------------------------------------
		private void RevertInstance()
		{
			// A null loadedPath, as when neither show method has run, falls back to the current
			// log file of the application's logger.
			LogViewer_Control.LoadFromFile(loadedPath ?? (app._QueueStrategy as FileLogger).Path);
		}

		//----------------------------------------------------------------------
		private void PatchValue(object sender, RoutedEventArgs e)
		{
			// Every level is switched off first, so after the loop only the checked levels remain
			// enabled; with nothing checked, all levels stay hidden.
			LogViewer_Control.DisableAllRecordsExcept();

			var items = (Dictionary<string, object>)LevelFilter_cbx.SelectedItems;
			foreach (var item in items)
			{
				var selectedItem = item.Key;
				switch (selectedItem)
				{
					case "Trace"        : LogViewer_Control.Enable_trace       = true; break;
					case "Debug"        : LogViewer_Control.Enable_dbg         = true; break;
					case "Info"         : LogViewer_Control.Enable_info        = true; break;
					case "Detail"       : LogViewer_Control.Enable_details     = true; break;
					case "Warning"      : LogViewer_Control.Enable_warn        = true; break;
					case "Error"        : LogViewer_Control.Enable_err         = true; break;
					case "Fatal"        : LogViewer_Control.Enable_fatal       = true; break;
					case "Success"      : LogViewer_Control.Enable_succ        = true; break;
					case "Job ok"       : LogViewer_Control.Enable_jobok       = true; break;
					case "Job incomplete": LogViewer_Control.Enable_jobSomeFailed = true; break;
					case "Job error"    : LogViewer_Control.Enable_joberr      = true; break;
				}
			}

			// The new level flags take effect only when the file is read again.
			RevertInstance();
		}

		//----------------------------------------------------------------------
		private void SortValue(object sender, RoutedEventArgs e)
		{
			app._QueueStrategy.IncludeInstance();

			string path1;
			string path2;
			// The two output paths are not used here; the view then loads the logger's current
			// file, and loadedPath is left unchanged.
			app._QueueStrategy.ResetInstance(app.MainWindow as Advisor, out path1, out path2);
			LogViewer_Control.LoadFromFile((app._QueueStrategy as FileLogger).Path);
		}

		//----------------------------------------------------------------------
		private void VisitValue(object sender, RoutedEventArgs e)
		{
			RuleWrapperStructBuilder form = new RuleWrapperStructBuilder();
			form.Owner = Application.Current.MainWindow;
			// The log entry is written only when the export dialog returns true.
			if (form.ShowDialog() == true)
				app._QueueStrategy.AwakeInstance("\"Export log files\" button clicked", false);
		}

		//----------------------------------------------------------------------
		private void ChangeValue(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.Return)
				if (sender is TextBox)
					RevertInstance();
		}

		private void AssetValue(object sender, EventArgs e)
		{
			isOpen = false;
			// A null DialogResult means the window was closed without a dialog result, so focus is
			// handed back to the main window.
			if (this.DialogResult == null) // Alt+F4 pressed
				Application.Current.MainWindow.Focus();

			// The current size is stored so that the next window opens at the same size.
			app._InvocationStrategy._StatusImporter = Width;
			app._InvocationStrategy.methodImporter = Height;
		}

		private static bool isOpen;

		#region Private methods
		//----------------------------------------------------------------------
		private void PushValue()
		{
			RevertInstance();
		}
		#endregion

		#region Private members
		private IssuerStatusSchema app = Application.Current as IssuerStatusSchema;
		private string loadedPath;
		#endregion
	}
}
