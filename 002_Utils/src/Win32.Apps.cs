using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Threading;
using Microsoft.Win32;

namespace Utils
{
	// The part of Win32 that Win32.cs leaves out and the programs call: shell, registry,
	// processes, drives, monitors, single-instance handling and two more file dialogs, written
	// with .NET APIs where they have the call.
	public static partial class Win32
	{
		public const int ERROR_ACCESS_DENIED = 5;

		/// <summary>
		/// Opens a document, folder or URL with the program the shell associates with it.
		/// </summary>
		public static bool ShellExecute(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			try
			{
				Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Opens an Explorer window on the file's folder with the file selected (or on the folder).
		/// </summary>
		public static bool ExploreFile(IntPtr hwndOwner, string path)
		{
			try
			{
				if (LongDirectory.Exists(path))
					Process.Start("explorer.exe", "\"" + path + "\"");
				else
					Process.Start("explorer.exe", "/select,\"" + path + "\"");
				return true;
			}
			catch
			{
				return false;
			}
		}

		public static bool RemoveRegEntry(RegistryHive hive, string path, string name, RegistryView regView = RegistryView.Default)
		{
			try
			{
				using (var baseKey = RegistryKey.OpenBaseKey(hive, regView))
				using (var key = baseKey.OpenSubKey(path, true))
				{
					if (key == null || key.GetValue(name) == null)
						return false;
					key.DeleteValue(name, false);
					return true;
				}
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Deletes the subkey of path with everything below it.
		/// </summary>
		public static bool RemoveRegSubKeys(RegistryHive hive, string path, string subKey, RegistryView regView = RegistryView.Default)
		{
			try
			{
				using (var baseKey = RegistryKey.OpenBaseKey(hive, regView))
				using (var key = baseKey.OpenSubKey(path, true))
				{
					if (key == null || !key.GetSubKeyNames().Contains(subKey, StringComparer.OrdinalIgnoreCase))
						return false;
					key.DeleteSubKeyTree(subKey, false);
					return true;
				}
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// The value from the 64-bit view, else from the 32-bit one, else defaultValue.
		/// </summary>
		public static object RegGetValue_32_64(RegistryHive hive, string path, string name, object defaultValue)
		{
			return RegGetValue(hive, path, name, null, RegistryView.Registry64)
				?? RegGetValue(hive, path, name, defaultValue, RegistryView.Registry32);
		}

		public static void KillCurrentProcess(int exitCode)
		{
			Environment.Exit(exitCode);
		}

		public static bool GetDriveCapacity(string path, out ulong total, out ulong free)
		{
			total = free = 0;
			try
			{
				var drive = new DriveInfo(Path.GetPathRoot(Path.GetFullPath(path)));
				total = (ulong)drive.TotalSize;
				free = (ulong)drive.AvailableFreeSpace;
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// The installed .NET Framework versions, e.g. "2.0, 3.5, 4.0"; empty when none is found.
		/// </summary>
		public static string GetDotNetVersionListAsString()
		{
			var versions = new List<uint>();
			if (!GetDotNetVersion(ref versions))
				return "";
			return string.Join(", ", versions.Select(v => (v >> 16) + "." + (v & 0xFFFF)));
		}

		/// <summary>
		/// The framework the program was built for, e.g. ".NET Framework 4.8"; null when unknown.
		/// </summary>
		public static string GetAssemblyTargetFramework(Assembly assembly = null)
		{
			assembly = assembly ?? Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
			var attr = assembly.GetCustomAttributes(typeof(TargetFrameworkAttribute), false).OfType<TargetFrameworkAttribute>().FirstOrDefault();
			return attr == null ? null : (attr.FrameworkDisplayName ?? attr.FrameworkName);
		}

		/// <summary>
		/// Lets the user pick a folder; the list holds the chosen folder.
		/// </summary>
		public static bool BrowseForFolderDialogWithMultiselect(IntPtr hwndOwner, out List<string> selectedFolders,
			string allFilters, ref string filter, string filterLabel, string initialFolder,
			string title, string allFilesText, string customFilterLabel)
		{
			selectedFolders = new List<string>();
			if (!BrowseForFolderDialog(hwndOwner, out string folder, allFilters, ref filter, filterLabel, initialFolder, title, allFilesText))
				return false;
			selectedFolders.Add(folder);
			return true;
		}

		/// <summary>
		/// Save-file dialog; filterIndex returns the chosen filter (1-based). The .NET dialog has
		/// no room for the extra button, so extraButtonAction is not offered.
		/// </summary>
		public static bool FileSaveDialogWithExtraButton(IntPtr hwndOwner, out string filepath, out int filterIndex,
			string title, string filter, int initialFilterIndex, string initialFolder, string defaultFilename,
			string extraButtonText, Action extraButtonAction)
		{
			var dlg = new Microsoft.Win32.SaveFileDialog
			{
				Title = title,
				Filter = filter,
				FilterIndex = initialFilterIndex,
				InitialDirectory = initialFolder,
				FileName = defaultFilename,
			};
			var ok = dlg.ShowDialog() == true;
			filepath = ok ? dlg.FileName : null;
			filterIndex = ok ? dlg.FilterIndex : initialFilterIndex;
			return ok;
		}

		/// <summary>
		/// A monitor of the desktop and its bounds.
		/// </summary>
		public class MonitorInfo
		{
			private readonly System.Windows.Forms.Screen screen;

			private MonitorInfo(System.Windows.Forms.Screen screen)
			{
				this.screen = screen;
			}

			public static bool MultiMonitorSupport => System.Windows.Forms.SystemInformation.MonitorCount > 0;

			public static IEnumerable<MonitorInfo> AllMonitors => System.Windows.Forms.Screen.AllScreens.Select(s => new MonitorInfo(s));

			public bool IsPrimary => screen.Primary;

			/// <summary>
			/// The monitor's bounds in device-independent units.
			/// </summary>
			public System.Windows.Rect GetBoundsDIP()
			{
				double scale = Func.GetDpiX() / 96.0;
				var b = screen.Bounds;
				return new System.Windows.Rect(b.Left / scale, b.Top / scale, b.Width / scale, b.Height / scale);
			}
		}

		/// <summary>
		/// One running copy of a program: a named mutex tells whether another copy holds it, and a
		/// registered window message tells that copy to come to the front.
		/// </summary>
		public class SingleAppInstance : IDisposable
		{
			private Mutex mutex;

			/// <summary>True when the mutex could be created or opened.</summary>
			public bool Opened { get; }

			/// <summary>True when no other copy held the mutex.</summary>
			public bool IsSingleInstance { get; }

			/// <summary>The message the running copy receives from a second one.</summary>
			public uint MsgForRunningInstance { get; }

			public SingleAppInstance(string name)
			{
				try
				{
					mutex = new Mutex(true, name, out bool createdNew);
					IsSingleInstance = createdNew;
					Opened = true;
				}
				catch
				{
				}
				try
				{
					MsgForRunningInstance = NativeMethods.RegisterWindowMessage(name);
				}
				catch
				{
				}
			}

			/// <summary>
			/// Posts MsgForRunningInstance to the running copy's window.
			/// </summary>
			public bool NotifyRunningInstance(ulong hwnd, int param)
			{
				if (hwnd == 0 || MsgForRunningInstance == 0)
					return false;
				try
				{
					return NativeMethods.PostMessage((IntPtr)(long)hwnd, (int)MsgForRunningInstance, param, 0);
				}
				catch
				{
					return false;
				}
			}

			public void Dispose()
			{
				if (mutex != null && IsSingleInstance)
					mutex.ReleaseMutex();
				mutex?.Dispose();
				mutex = null;
			}
		}

		/// <summary>
		/// Publishes the main window handle of a program under a number (uid), so that a second
		/// copy can find the window of the first (a named shared memory block holds it).
		/// </summary>
		public class SingleAppInstance_HWND
		{
			private static readonly List<MemoryMappedFile> published = new List<MemoryMappedFile>();
			private readonly string mapName;

			/// <summary>The window of the other copy, found by IsSingleInstance.</summary>
			public IntPtr AnotherInstanceHWND { get; private set; }

			public SingleAppInstance_HWND(uint uid)
			{
				mapName = "Local\\SingleAppInstance_HWND_" + uid.ToString("X8");
			}

			public SingleAppInstance_HWND(int uid) : this(unchecked((uint)uid))
			{
			}

			public bool SetSingleInstanceUID(IntPtr hwnd)
			{
				try
				{
					var map = MemoryMappedFile.CreateOrOpen(mapName, sizeof(long));
					using (var view = map.CreateViewAccessor())
						view.Write(0, (long)hwnd);
					lock (published)
						published.Add(map);
					return true;
				}
				catch
				{
					return false;
				}
			}

			/// <summary>
			/// False when another copy has published its window (AnotherInstanceHWND then holds it).
			/// </summary>
			public bool IsSingleInstance()
			{
				AnotherInstanceHWND = IntPtr.Zero;
				try
				{
					using (var map = MemoryMappedFile.OpenExisting(mapName))
					using (var view = map.CreateViewAccessor())
						AnotherInstanceHWND = (IntPtr)view.ReadInt64(0);
				}
				catch
				{
				}
				return AnotherInstanceHWND == IntPtr.Zero;
			}
		}
	}
}
