/*
 * Holds the application's routed commands as static properties, each built once by the static
 * constructor with a name, WindowCommands as owner type and, for most, one or more key gestures. A
 * CommandBinding matches on the command instance, so the object stored here is what key presses
 * and handlers must share for a command to reach its handler.
 */
using System;
using System.CodeDom;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PrintConductor
{
	/// <summary>
	/// All state is static, so an instance carries nothing and creating one has no effect on the
	/// commands.
	/// </summary>
	public class WindowCommands
	{

		/// <summary>
		/// Ctrl+Alt+I.
		/// </summary>
		public static RoutedCommand EditIniFile_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return editIniFileCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				// The setter is public, but replacing a command leaves any binding or gesture made
				// on the old instance attached to that old object.
				editIniFileCommand = value;
			}
		}

		public static RoutedCommand Find_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return findCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				findCommand = value;
			}
		}

		public static RoutedCommand ViewLog_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return viewLogCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				viewLogCommand = value;
			}
		}

		public static RoutedCommand ShowTaskLauncher_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return showTaskLauncherCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				showTaskLauncherCommand = value;
			}
		}

		public static RoutedCommand ShowHistoryPane_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return showHistoryPaneCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				showHistoryPaneCommand = value;
			}
		}

		/// <summary>
		/// The static constructor adds no input gesture for this command, so no key chord raises it
		/// unless one is added to its InputGestures.
		/// </summary>
		public static RoutedCommand RemoveSelected_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return removeSelectedCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				removeSelectedCommand = value;
			}
		}

		public static RoutedCommand Debug_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return debugCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				debugCommand = value;
			}
		}

		public static RoutedCommand PasteFiles_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return pasteFilesCommand;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				pasteFilesCommand = value;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public WindowCommands()
		{
		}

		/// <summary>
		/// These stay null until the static constructor's gated block runs, and every getter
		/// returns them as stored.
		/// </summary>
		private static RoutedCommand editIniFileCommand;
		private static RoutedCommand findCommand;
		private static RoutedCommand viewLogCommand;
		private static RoutedCommand showTaskLauncherCommand;
		private static RoutedCommand showHistoryPaneCommand;
		private static RoutedCommand removeSelectedCommand;
		private static RoutedCommand debugCommand;
		private static RoutedCommand pasteFilesCommand;
		[MethodImpl(MethodImplOptions.NoInlining)]
		static WindowCommands()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
			// All command creation sits behind this check: if it returns false, all eight
			// properties stay null.
			if (Utils.Records.IssuerHelperRecord.SetupProperty(624))
			{
				Utils.Records.IssuerHelperRecord.ListProperty();
				Utils.Bridges.CreatorProxy.CompareEvent();
				// Each command's name comes from VerifyProperty with a fixed key, and all eight
				// use WindowCommands as their owner type.
				EditIniFile_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91524), typeof(WindowCommands));
				EditIniFile_Command.InputGestures.Add(new KeyGesture(Key.I, ModifierKeys.Control | ModifierKeys.Alt));
				Find_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91566), typeof(WindowCommands));
				// Find and ShowHistoryPane use plain Ctrl, while EditIniFile, ViewLog,
				// ShowTaskLauncher and Debug use Ctrl+Alt.
				Find_Command.InputGestures.Add(new KeyGesture(Key.F, ModifierKeys.Control));
				ViewLog_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91594), typeof(WindowCommands));
				ViewLog_Command.InputGestures.Add(new KeyGesture(Key.L, ModifierKeys.Control | ModifierKeys.Alt));
				ShowTaskLauncher_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91628), typeof(WindowCommands));
				ShowTaskLauncher_Command.InputGestures.Add(new KeyGesture(Key.T, ModifierKeys.Control | ModifierKeys.Alt));
				ShowHistoryPane_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91680), typeof(WindowCommands));
				ShowHistoryPane_Command.InputGestures.Add(new KeyGesture(Key.H, ModifierKeys.Control));
				RemoveSelected_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91730), typeof(WindowCommands));
				Debug_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91778), typeof(WindowCommands));
				Debug_Command.InputGestures.Add(new KeyGesture(Key.D, ModifierKeys.Control | ModifierKeys.Alt));
				PasteFiles_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91808), typeof(WindowCommands));
				// Paste gets two gestures, Ctrl+V and Shift+Insert, so either chord raises the
				// same command.
				PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.V, ModifierKeys.Control));
				PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.Insert, ModifierKeys.Shift));
			}
		}
	}
}
