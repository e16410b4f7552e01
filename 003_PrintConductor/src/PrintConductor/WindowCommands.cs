using System;
using System.CodeDom;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PrintConductor
{
	/// <summary>
	/// Static holder for the main window's routed commands; each one is built once in the static
	/// constructor and shared by every window that binds to it.
	/// </summary>
	public class WindowCommands
	{

		/// <summary>
		/// Ctrl+Alt+I. The getter and setter shown keep no value, so the result of a read does not
		/// depend on the assignment made in the static constructor.
		/// </summary>
		public static RoutedCommand EditIniFile_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// Ctrl+F.
		/// </summary>
		public static RoutedCommand Find_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// Ctrl+Alt+L.
		/// </summary>
		public static RoutedCommand ViewLog_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// Ctrl+Alt+T.
		/// </summary>
		public static RoutedCommand ShowTaskLauncher_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// Ctrl+H.
		/// </summary>
		public static RoutedCommand ShowHistoryPane_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		public static RoutedCommand RemoveSelected_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		/// <summary>
		/// Ctrl+Alt+D.
		/// </summary>
		public static RoutedCommand Debug_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		public static RoutedCommand PasteFiles_Command
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return null;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public WindowCommands()
		{
		}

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
			// All command setup sits behind this check; when it returns false every command
			// property keeps its default value.
			Utils.Records.IssuerHelperRecord.RunProperty();
			if (Utils.Records.IssuerHelperRecord.SetupProperty(624))
			{
				Utils.Records.IssuerHelperRecord.ListProperty();
				Utils.Bridges.CreatorProxy.CompareEvent();
				// Each command is created first and given its key gestures right after, so a
				// gesture is never added to a null command.
				EditIniFile_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91524), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				EditIniFile_Command.InputGestures.Add(new KeyGesture(Key.I, ModifierKeys.Control | ModifierKeys.Alt));
				Find_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91566), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				Find_Command.InputGestures.Add(new KeyGesture(Key.F, ModifierKeys.Control));
				ViewLog_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91594), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				ViewLog_Command.InputGestures.Add(new KeyGesture(Key.L, ModifierKeys.Control | ModifierKeys.Alt));
				ShowTaskLauncher_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91628), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				ShowTaskLauncher_Command.InputGestures.Add(new KeyGesture(Key.T, ModifierKeys.Control | ModifierKeys.Alt));
				ShowHistoryPane_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91680), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				ShowHistoryPane_Command.InputGestures.Add(new KeyGesture(Key.H, ModifierKeys.Control));
				// RemoveSelected gets no key gesture here, so it runs only through whatever
				// invokes it directly.
				RemoveSelected_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91730), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				Debug_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91778), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				Debug_Command.InputGestures.Add(new KeyGesture(Key.D, ModifierKeys.Control | ModifierKeys.Alt));
				// Paste has two gestures, Ctrl+V and Shift+Insert, so both paste shortcuts reach
				// the same command.
				PasteFiles_Command = new RoutedCommand(Utils.Records.IssuerHelperRecord.VerifyProperty(91808), Type.GetTypeFromHandle(PrintConductor.Visitors.RecordSchemaVisitor.MapEvent(33554454)));
				PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.V, ModifierKeys.Control));
				PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.Insert, ModifierKeys.Shift));
			}
		}
	}
}
