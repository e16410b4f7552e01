using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Security.Principal;
using System.Diagnostics;
using System.Windows.Threading;
using System.Xml.Serialization;
using System.Windows;
using System.Windows.Interop;
using Microsoft.Win32;
using System.Xml.Linq;
using System.Windows.Forms;
using System.Security;
using System.Runtime.CompilerServices;

namespace Utils
{
	#region Boot API command and result codes

	public static partial class Win32
	{
		#region Message box constants

		// For the uStyle parameter
		// Informs the system to return immediately after displaying the message box.
		// This function is similar to the way the MessageBox function behaves, except that the MessageBox function waits until the user selects a button before returning.
		// To specify the MB_SERVICE_NOTIFICATION flag, the calling thread must have the SE_TCB_NAME privilege.
		// If not, the function still displays the message box, but it uses the default settings.
		public const uint MB_OK = 0x00000000;
		public const uint MB_OKCANCEL = 0x00000001;
		public const uint MB_ABORTRETRYIGNORE = 0x00000002;
		public const uint MB_YESNOCANCEL = 0x00000003;
		public const uint MB_YESNO = 0x00000004;
		public const uint MB_RETRYCANCEL = 0x00000005;
		public const uint MB_CANCELTRYCONTINUE = 0x00000006;

		public const uint MB_ICONERROR = 0x00000010;
		public const uint MB_ICONQUESTION = 0x00000020;
		public const uint MB_ICONWARNING = 0x00000030;
		public const uint MB_ICONINFORMATION = 0x00000040;
		public const uint MB_USERICON = 0x00000080;

		public const uint MB_DEFBUTTON1 = 0x00000000;
		public const uint MB_DEFBUTTON2 = 0x00000100;
		public const uint MB_DEFBUTTON3 = 0x00000200;
		public const uint MB_DEFBUTTON4 = 0x00000300;

		public const uint MB_APPLMODAL = 0x00000000;
		public const uint MB_SYSTEMMODAL = 0x00001000;
		public const uint MB_TASKMODAL = 0x00002000;
		public const uint MB_HELP = 0x00004000;

		public const uint MB_NOFOCUS = 0x00008000;
		public const uint MB_SETFOREGROUND = 0x00010000;
		public const uint MB_DEFAULT_DESKTOP_ONLY = 0x00020000;

		public const uint MB_TOPMOST = 0x00040000;
		public const uint MB_RIGHT = 0x00080000;
		public const uint MB_RTLREADING = 0x00100000;

		#endregion

		private delegate IntPtr WindowProcDelegate(IntPtr hWnd, int message, IntPtr wParam, IntPtr lParam);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsRunAsAdmin()
		{
			try
			{
				WindowsIdentity windowsIdentity = WindowsIdentity.GetCurrent();
				WindowsPrincipal windowsPrincipal = new WindowsPrincipal(windowsIdentity);

				return windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator);
			}
			catch
			{
			}
			return false;
		}
		
		/// <summary>
		/// Reports whether the user belongs to Administrators even when running with a filtered
		/// token. Under UAC the limited token hides the group, so the linked elevated token is
		/// checked instead.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsUserInAdminGroup()
		{
			bool fInAdminGroup = false;
			NativeMethods.SafeTokenHandle hToken = null;
			NativeMethods.SafeTokenHandle hTokenToCheck = null;
			IntPtr pElevationType = IntPtr.Zero;
			IntPtr pLinkedToken = IntPtr.Zero;
			int cbSize = 0;

			try
			{
				// Open the access token of the current process for query and duplicate.
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, NativeMethods.TOKEN_QUERY | NativeMethods.TOKEN_DUPLICATE, out hToken))
					throw new Win32Exception();

				// Determine whether system is running Windows Vista or later (major version >= 6) 
				// because they support linked tokens, but previous versions (major version < 6) do not.
				if (Environment.OSVersion.Version.Major >= 6)
				{
					// Running Windows Vista or later (major version >= 6). 
					// Determine token type: limited, elevated, or default. 

					// Allocate a buffer for the elevation type information (TOKEN_ELEVATION_TYPE is a 32-bit enum).
					cbSize = sizeof(int);
					pElevationType = Marshal.AllocHGlobal(cbSize);
					if (pElevationType == IntPtr.Zero)
						throw new Win32Exception();

					// Retrieve token elevation type information.
					if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenElevationType, pElevationType,
						cbSize, out cbSize))
						throw new Win32Exception();

					// Marshal the TOKEN_ELEVATION_TYPE enum from native to .NET.
					NativeMethods.TOKEN_ELEVATION_TYPE elevType = (NativeMethods.TOKEN_ELEVATION_TYPE)Marshal.ReadInt32(pElevationType);

					// If limited, get the linked elevated token for further check.
					if (elevType == NativeMethods.TOKEN_ELEVATION_TYPE.TokenElevationTypeLimited)
					{
						// Allocate a buffer for the linked token.
						cbSize = IntPtr.Size;
						pLinkedToken = Marshal.AllocHGlobal(cbSize);
						if (pLinkedToken == IntPtr.Zero)
							throw new Win32Exception();

						// Get the linked token.
						if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenLinkedToken, pLinkedToken,
							cbSize, out cbSize))
							throw new Win32Exception();
						
						// Marshal the linked token value from native to .NET.
						IntPtr hLinkedToken = Marshal.ReadIntPtr(pLinkedToken);
						// The linked token is wrapped so that finally closes it along with the
						// other handle.
						hTokenToCheck = new NativeMethods.SafeTokenHandle(hLinkedToken);
					}
				}

				// First, if limited token (or no need to open a linked token) and, therefore, there is no linked token.
				if (hTokenToCheck == null)
				{
					// Create a duplicate of the current temporary process token, if it is not duplicated yet.
					// Impersonation level: SecurityIdentification.
					// Token type: TokenImpersonation.
					if (!NativeMethods.DuplicateToken(hToken, NativeMethods.SECURITY_IMPERSONATION_LEVEL.SecurityIdentification, out hTokenToCheck))
						throw new Win32Exception();
				}

				// Second, check if it is user's token.
				{
					WindowsIdentity _identity = new WindowsIdentity(hTokenToCheck.DangerousGetHandle());

					// Check if it is user admin group's token.
					WindowsPrincipal _principal = new WindowsPrincipal(_identity);
				
					// Check if this token has the Administrators group enabled.
					fInAdminGroup = _principal.IsInRole(WindowsBuiltInRole.Administrator);
				}
			}
			catch
			{
				// Any failure reports "not in group" and never throws. finally still runs cleanup.
				return false;
			}
			finally
			{
				// Centralize cleanup for all allocated resources.
				{
					if (hToken != null)
					{
						hToken.Close();
						hToken = null;
					}
					if (hTokenToCheck != null)
					{
						hTokenToCheck.Close();
						hTokenToCheck = null;
					}
					if (pElevationType != IntPtr.Zero)
					{
						Marshal.FreeHGlobal(pElevationType);
						pElevationType = IntPtr.Zero;
					}
					if (pLinkedToken != IntPtr.Zero)
					{
						Marshal.FreeHGlobal(pLinkedToken);
						pLinkedToken = IntPtr.Zero;
					}
				}
			}
			return fInAdminGroup;
		}

		/// <summary>
		/// Returns whether the current token is elevated, using TokenElevation. Any failure returns
		/// false.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsProcessElevated()
		{
			bool fIsElevated = false;
			NativeMethods.SafeTokenHandle hToken = null;
			IntPtr pTokenElevation = IntPtr.Zero;

			try
			{
				// Open the access token of the current process for query.
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, NativeMethods.TOKEN_QUERY, out hToken))
					throw new Win32Exception();

				// Allocate a buffer for the elevation information.
				int cbSize = Marshal.SizeOf(typeof(NativeMethods.TOKEN_ELEVATION));

				pTokenElevation = Marshal.AllocHGlobal(cbSize);
				if (pTokenElevation == IntPtr.Zero)
					throw new Win32Exception();

				// Retrieve token elevation information.
				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenElevation,
						pTokenElevation, cbSize, out cbSize))
					throw new Win32Exception();

				// Marshal the TOKEN_ELEVATION struct from native to .NET object.
				NativeMethods.TOKEN_ELEVATION elevation =
					(NativeMethods.TOKEN_ELEVATION)Marshal.PtrToStructure(pTokenElevation, typeof(NativeMethods.TOKEN_ELEVATION));

				// TOKEN_ELEVATION.TokenIsElevated is a Boolean value that indicates whether the access token is an elevated token.
				fIsElevated = (elevation.TokenIsElevated != 0);
			}
			catch
			{
				return false;
			}
			finally
			{
				// Centralize cleanup for all allocated resources.
				{
					if (hToken != null)
					{
						hToken.Close();
						hToken = null;
					}
					if (pTokenElevation != IntPtr.Zero)
					{
						Marshal.FreeHGlobal(pTokenElevation);
						pTokenElevation = IntPtr.Zero;
					}
				}
			}
			return fIsElevated;
		}

		/// <summary>
		/// Gets the integrity level of the current process.
		/// </summary>
		/// <returns>Current integrity level of the current process. -1 if not integrity support or error occurred.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static int GetProcessIntegrityLevel()
		{
			int IL = -1;
			NativeMethods.SafeTokenHandle hToken = null;
			
			int cbTokenIL = 0;
			IntPtr pTokenIL = IntPtr.Zero;

			try
			{
				// Open the access token of the current process with TOKEN_QUERY.
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, NativeMethods.TOKEN_QUERY, out hToken))
					throw new Win32Exception();

				// Then we must query the size of the integrity level information associated with the token.
				// Note that we expect GetTokenInformation to return false with the last error as ERROR_INSUFFICIENT_BUFFER,
				// because we pass a NULL buffer in this call. Any other error is thrown.
				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenIntegrityLevel,
					IntPtr.Zero, 0, out cbTokenIL))
				{
					int error = Marshal.GetLastWin32Error();
					if (error != NativeMethods.ERROR_INSUFFICIENT_BUFFER)
						throw new Win32Exception(error);
				}

				// Now we allocate a buffer for the integrity level information.
				pTokenIL = Marshal.AllocHGlobal(cbTokenIL);
				if (pTokenIL == IntPtr.Zero)
					throw new Win32Exception();

				// Retrieve token integrity level information.
				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenIntegrityLevel,
					pTokenIL, cbTokenIL, out cbTokenIL))
					throw new Win32Exception();

				// Marshal the TOKEN_MANDATORY_LABEL struct from native to .NET object.
				NativeMethods.TOKEN_MANDATORY_LABEL tokenIL = (NativeMethods.TOKEN_MANDATORY_LABEL)Marshal.PtrToStructure(
					pTokenIL, typeof(NativeMethods.TOKEN_MANDATORY_LABEL));

				// Integrity Level SIDs are in the form of S-1-16-0xXXXX. (e.g. S-1-16-0x1000 stands for low integrity level SID).
				// There is one and only one subauthority.
				IntPtr pIL = NativeMethods.GetSidSubAuthority(tokenIL.Label.Sid, 0);
				IL = Marshal.ReadInt32(pIL);
			}
			catch
			{
				return -1;
			}
			finally
			{
				// Centralize cleanup for all allocated resources.
				{
					if (hToken != null)
					{
						hToken.Close();
						hToken = null;
					}
					if (pTokenIL != IntPtr.Zero)
					{
						Marshal.FreeHGlobal(pTokenIL);
						pTokenIL = IntPtr.Zero;
					}
				}
			}
			return IL;
		}
		
		/// <summary>
		/// Returns the system text for a Win32 error code, with the trailing CR/LF removed. Unknown
		/// codes give "".
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        public static string SysErrorMessage(int errorCode)
        {
            StringBuilder Buff = new StringBuilder(512);

            if (NativeMethods.FormatMessageW((uint)(NativeMethods.FormatMessageFlags.FromSystem | NativeMethods.FormatMessageFlags.IgnoreInserts),
                IntPtr.Zero, (uint)errorCode, 0, Buff, (uint)Buff.Capacity, null) == 0)
                return "";

            return Buff.ToString().TrimEnd('\r', '\n');
        }

		/// <summary>
		/// Returns the horizontal DPI of the monitor under the window's top-left corner. If
		/// GetDpiForMonitor throws (the export is missing on older systems), it falls back to the
		/// screen DC's LOGPIXELSX.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static uint GetMonitorDpiFromHWND(IntPtr hWnd, NativeMethods.MONITOR_DPI_TYPE dpiType)
		{
			NativeMethods.RECT windowRect;
			NativeMethods.GetWindowRect(hWnd, out windowRect);
			IntPtr hMonitor = NativeMethods.MonitorFromPoint(new NativeMethods.POINT(windowRect.left, windowRect.top), 
				NativeMethods.MONITOR_DEFAULTTONEAREST);
			try
			{
				uint dpiX, dpiY;
				NativeMethods.GetDpiForMonitor(hMonitor, dpiType, out dpiX, out dpiY);
				return dpiX;
			}
			catch
			{
			}
			IntPtr screenDC = NativeMethods.GetDC(IntPtr.Zero);
			int dpi = NativeMethods.GetDeviceCaps(screenDC, NativeMethods.LOGPIXELSX);
			NativeMethods.ReleaseDC(IntPtr.Zero, screenDC);
			return (uint)dpi;
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static System.Windows.Point GetScreenCursorPosition()
		{
			NativeMethods.POINT pt;
			NativeMethods.GetCursorPos(out pt);
			return new System.Windows.Point(pt.X, pt.Y);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void MsgBox(string msg)
		{
			NativeMethods.MessageBoxW(0, msg, "MsgBox", 0x0);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void MsgBox(string msg, string title, uint flags)
		{
			NativeMethods.MessageBoxW(0, msg, title, flags);
		}
		
		/// <summary>
		/// Drains and dispatches all pending messages for this thread without blocking. Re-entrancy
		/// into UI handlers is possible.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void AppProcessMessages()
		{
			NativeMethods.MSG msg = new NativeMethods.MSG();
			while (NativeMethods.PeekMessage(ref msg, IntPtr.Zero, 0, 0, NativeMethods.PM_REMOVE))
			{
				NativeMethods.TranslateMessage(ref msg);
				NativeMethods.DispatchMessage(ref msg);
			}
		}

		/// <summary>
		/// The presence of the WofIsExternalFile export is used as a test for newer Windows 10
		/// builds. Only then does RtlGetVersion overwrite osInfo with the true version.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool IsWindows10Build1511AndHigher(ref NativeMethods.OSVERSIONINFOEXW osInfo)
		{
			IntPtr hModKernel = NativeMethods.LoadLibrary("kernel32.dll");
			if (hModKernel == IntPtr.Zero)
				return false;

			IntPtr pWofIsExternalFile = NativeMethods.GetProcAddress(hModKernel, "WofIsExternalFile");
			bool result = false;
			if (pWofIsExternalFile != IntPtr.Zero)
			{
				NativeMethods.RtlGetVersion(ref osInfo);
				result = true;
			}
			NativeMethods.FreeLibrary(hModKernel);
			return result;
		}
		
		/// <summary>
		/// Replaces the window procedure and returns the old one as a delegate. The caller must
		/// keep newWndProc alive while it is installed.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static WindowProcDelegate SubclassWindow(IntPtr hWnd, WindowProcDelegate newWndProc)
		{
			IntPtr newProc = Marshal.GetFunctionPointerForDelegate(newWndProc);
			IntPtr oldProc;
			// SetWindowLongPtr is a real export only on 64-bit. On 32-bit the SetWindowLong entry
			// is used.
			if (IntPtr.Size == 4)
			{
				// 32-bit
				oldProc = NativeMethods.SetWindowLongPtr32(hWnd, NativeMethods.GWLP_WNDPROC, newProc);
			}
			else
			{
				// 64-bit
				oldProc = NativeMethods.SetWindowLongPtr64(hWnd, NativeMethods.GWLP_WNDPROC, newProc);
			}
			return (WindowProcDelegate)Marshal.GetDelegateForFunctionPointer(
				oldProc, typeof(WindowProcDelegate));
		}
		
		/// <summary>
		/// Asks VerifyVersionInfoW whether the OS is at least major.minor on the NT platform. This
		/// is not affected by the version lie GetVersionEx tells applications without a manifest.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool IsOsVersionOrGreater(int major, int minor)
		{
			NativeMethods.OSVERSIONINFOEXW osInfo = new NativeMethods.OSVERSIONINFOEXW();
			UInt64 conditionMask = 0;

			osInfo.dwOSVersionInfoSize = Marshal.SizeOf(typeof(NativeMethods.OSVERSIONINFOEXW));
			osInfo.dwMajorVersion = major;
			osInfo.dwMinorVersion = minor;
			osInfo.dwPlatformId = NativeMethods.VER_PLATFORM_WIN32_NT;

			conditionMask = NativeMethods.VerSetConditionMask(conditionMask, NativeMethods.VER_MAJORVERSION,
				NativeMethods.VER_GREATER_EQUAL);
			conditionMask = NativeMethods.VerSetConditionMask(conditionMask, NativeMethods.VER_MINORVERSION,
				NativeMethods.VER_GREATER_EQUAL);
			conditionMask = NativeMethods.VerSetConditionMask(conditionMask, NativeMethods.VER_PLATFORMID,
				NativeMethods.VER_EQUAL);

			bool result = NativeMethods.VerifyVersionInfoW(ref osInfo, NativeMethods.VER_MAJORVERSION +
				NativeMethods.VER_MINORVERSION + NativeMethods.VER_PLATFORMID, conditionMask);

			if (!result)
			{
				NativeMethods.GetLastError();
			}
			return result;
		}

		/// <summary>
		/// Tries to get the real OS version number values (\a major > 0).
		/// Do it normally first via GetVersionEx API, but then switch to the newer VerifyVersionInfo API.
		/// </summary>
		/// <returns>true if success, otherwise false.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool GetRealOsVersion(out int major, out int minor, out int productType)
		{
			major = minor = productType = 0;
			NativeMethods.OSVERSIONINFOEXW osInfo = new NativeMethods.OSVERSIONINFOEXW();
			osInfo.dwOSVersionInfoSize = Marshal.SizeOf(typeof(NativeMethods.OSVERSIONINFOEXW));
			if (NativeMethods.GetVersionExW(ref osInfo) && osInfo.dwPlatformId == NativeMethods.VER_PLATFORM_WIN32_NT)
			{
				major = (int)osInfo.dwMajorVersion;
				minor = (int)osInfo.dwMinorVersion;
				productType = osInfo.wProductType;
			}

			int newMajor;
			// Each successful probe raises major and resets minor. For example, 6.2 probed up to
			// 10 gives 10.0, after which the minor loop runs.
			while (IsOsVersionOrGreater(newMajor = major + 1, 0))
			{
				major = newMajor;
				minor = 0;
			}

			int temp;
			while (IsOsVersionOrGreater(major, temp = minor + 1))
				minor = temp;

			// Windows 10 starts with version info: 6.2.9200.
			// Leave others as they are reported by GetVersionEx (e.g. 6.3.9600).
			if (major == 6 && minor == 2)
			{
				if (IsWindows10Build1511AndHigher(ref osInfo) && osInfo.dwMajorVersion > 6)
					major = 10;
			}
			// 0 means neither GetVersionEx nor probing found a version.
			return (major > 0);
		}

		/// <summary>
		/// Browse folder common Vista dialog box / old-styled dialog box for earlier OS versions.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool BrowseForFolderDialog(IntPtr hwndOwner, out string selectedFolder, 
			string allFilters, ref string filter, string filterLabel, string initialFolder, 
			string title, string allFilesText)
		{
			selectedFolder = null;
			bool success = false;
			if (OSVersionInfo.VersionNumber >= OSVersionInfo.WinVersion.WinVista)
			{
				VistaFolderBrowser browser = new VistaFolderBrowser();
				browser.Title = title;
				// set initial folder.
				browser.FolderPath = initialFolder;

				browser.Filter = allFilters;
				browser.FilterLabel = filterLabel;
				browser.AllFilesText = allFilesText;

				var result = browser.ShowDialog(hwndOwner);
				if (result == VistaFolderBrowser.DialogResult.OK)
				{
					success = true;
					selectedFolder = browser.FolderPath;
					// filter keeps its input value when the Vista dialog had no filter combo.
					if (!browser.SelectedFilter.IsNullOrEmpty())
						filter = browser.SelectedFilter;
				}
			}
			else
			{
				BrowseFolderDialog browser = new BrowseFolderDialog();
				// This flag is need, to indicate the browsing dialog to operate as 
				// described above.
				browser.AddFileTypesControl = true;
				// This property has to be set to display the upper part of the 
				// browsing dialog.
				browser.Description = "This is the default message!:" + filterLabel;
				// This property sets file types to use on the secondary content label on the 
				// browser dialog and can be used as a filter for the files displayed.
				browser.FileTypes = filter;
				// If a parent should be set:
				browser.Parent = hwndOwner;
				// Set the dialog title.
				if (!title.IsNullOrEmpty())
					browser.DialogTitle = title;
				// set initial folder.
				if (!initialFolder.IsNullOrEmpty())
					browser.SelectedPath = initialFolder;

				// Call the ShowDialog method.
				if (browser.ShowDialog() && !browser.SelectedPath.IsNullOrEmpty())
				{
					success = true;
					selectedFolder = browser.SelectedPath;
					filter = browser.FileTypes;
				}
			}
			return success;
		}
		
		/// <summary>
		/// Builds the system-default "language-COUNTRY" pair, for example "en-US". If one lookup
		/// fails, the result is partial or "".
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetCurrentLangCountryPair()
		{
			string locale = "";
			var sb = new StringBuilder(512);
			if (NativeMethods.GetLocaleInfo((IntPtr)NativeMethods.LANG_SYSTEM_DEFAULT, 
				NativeMethods.LCTYPE.LOCALE_SISO639LANGNAME, sb, 512) > 0)
			{
				locale = sb.ToString();
				locale += "-";
			}
			// sb is reused. GetLocaleInfo overwrites its contents, so the second value replaces
			// the first.
			if (NativeMethods.GetLocaleInfo((IntPtr)NativeMethods.LANG_SYSTEM_DEFAULT, 
				NativeMethods.LCTYPE.LOCALE_SISO3166CTRYNAME, sb, 512) > 0)
			{
				locale += sb.ToString();
			}
			return locale;
		}

		/// <summary>
		/// Measures text with DT_CALCRECT on a memory DC with the given font selected. Returns
		/// (width, height) in pixels.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static Tuple<int, int> GetTextSize(string text, IntPtr hFont, uint flag = NativeMethods.DT_SINGLELINE | NativeMethods.DT_NOCLIP)
		{
			IntPtr dc = NativeMethods.CreateCompatibleDC(IntPtr.Zero);
			IntPtr oldFont = NativeMethods.SelectObject(dc, hFont);
			NativeMethods.RECT rc = new NativeMethods.RECT(0, 0, 0, 0);
			NativeMethods.DrawTextW(dc, text, -1, ref rc, flag | NativeMethods.DT_CALCRECT);
			// The old font is selected back before DeleteDC, so hFont stays owned by the caller.
			NativeMethods.SelectObject(dc, oldFont);
			NativeMethods.DeleteDC(dc);
			return new Tuple<int, int>(rc.Width(), rc.Height());
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static TimeSpan GetUpTime()
		{
			try
			{
				UInt64 uptime_ms = 0;
				try
				{
					uptime_ms = NativeMethods.GetTickCount64();
				}
				catch
				{
					// Use GetTickCount( ) on XP or if GetTickCount64( ) is not exported.
					uptime_ms = NativeMethods.GetTickCount();
				}
				return TimeSpan.FromMilliseconds(uptime_ms);
			}
			catch
			{
			}
			return TimeSpan.Zero;
		}
		
		/// <summary>
		/// Reads a value from a registry hive and view. It returns defaultValue when the key is
		/// missing or on any exception.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object RegGetValue(RegistryHive hive, string path, string name, object defaultValue, 
			RegistryView regView /*RegistryView.Registry64, RegistryView.Registry32 or RegistryView.Default*/)
		{
			try
			{
				// Open the appropriate registry view.
				RegistryKey key = RegistryKey.OpenBaseKey(hive, regView);
				// Open a subkey as read-only.
				key = key.OpenSubKey(path);
				// If the RegistryKey exists, get the limited data.
				if (key != null)
				{
					return key.GetValue(name, defaultValue);
				}
			}
			catch
			{
			}
			return defaultValue;
		}

		/// <summary>
		/// Adds one entry per "vN[.M...]" subkey of the .NET Framework key, encoded as (major
		/// &lt;&lt; 16) | minor. For example, v4.0.30319 becomes 0x00040000. Entries that fail to
		/// parse are skipped.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static void CollectDotNetVersions(List<uint> dnver, string path)
		{
			try
			{
				// Open the appropriate registry view.
				RegistryKey key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default); // RegistryView.Default for 32/64 dual systems.
				// Open a subkey as read-only.
				key = key.OpenSubKey(path);
				// If the RegistryKey exists.
				if (key != null)
				{
					// Format: v4.0.30319.
					foreach (string subKey in key.GetSubKeyNames())
					{
						if (subKey.Length >= 2 && subKey[0] == 'v' && char.IsDigit(subKey[1]))
						{
							try
							{
								// Format: v4.0.30319.
								string[] ver = subKey.Substring(1).Split('.');// Take "4.0.30319" 
								if (ver.Length >= 1)
								{
									UInt32 major = Convert.ToUInt32(ver[0]); // "4" to number.
									// Only the first two parts are used. Build numbers are
									// ignored.
									UInt32 minor = (UInt32)((ver.Length > 1) ? Convert.ToUInt32(ver[1]) : 0);

									// Set left word as major version and right word as minor version.
									dnver.Add((major << 16) | minor);
								}
							}
							catch 
							{
							}
						}
					}
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// The list is cleared, filled, sorted and deduplicated, so v4.0 and v4.0.30319 give one
		/// entry. dnver is replaced by a new list instance.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool GetDotNetVersion(ref List<uint> dnver)
		{
			dnver.Clear();
			CollectDotNetVersions(dnver, @"Software\Microsoft\.NETFramework"); // Microsoft recommends to use this method.
			dnver.Sort();
			dnver = dnver.Distinct().ToList();
			return (dnver.Count > 0);
		}

		/// <summary>
		/// Kills all sub processes by parent process ID.
		///  
		/// Remark: orphaned processes like a virtual machine (e.g. VMware 'vmware-vmx.exe') spawned background application are not detected 
		/// with that method because the parent is changed to 'csrss.exe'
		/// by Windows.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static int KillAllSubprocessesByPid(UInt32 parentProcessId)
		{
			IntPtr hSnapshot = NativeMethods.CreateToolhelp32Snapshot(NativeMethods.SnapshotCreationFlags.PROCESS, 0);
			if (hSnapshot == NativeMethods.INVALID_HANDLE_VALUE)
				return 0;
			int nKilled = 0;
			try
			{
				var pe32 = new NativeMethods.PROCESSENTRY32
				{
					dwSize = (UInt32)Marshal.SizeOf(typeof(NativeMethods.PROCESSENTRY32))
				};

				if (!NativeMethods.Process32First(hSnapshot, ref pe32))
					return 0;
				
				List<IntPtr> pkill = new List<IntPtr>();
				// Loop through the snapshot.
				do
				{
					// Open real process and kill it.
					IntPtr hKilled = NativeMethods.OpenProcess(NativeMethods.PROCESS_QUERY_INFORMATION | NativeMethods.PROCESS_TERMINATE, false, pe32.th32ProcessID);
					if (hKilled != IntPtr.Zero)
					{
						if (pe32.th32ParentProcessID == parentProcessId)
						{
							// Add process handle to list. Do not terminate it here. Do it after the entire loop (fix for recursive enum problem).
							pkill.Add(hKilled);
							// First kill childs on the first level.
							KillAllSubprocessesByPid(pe32.th32ProcessID);
						}
						else
							NativeMethods.CloseHandle(hKilled);
					}
				} while (NativeMethods.Process32Next(hSnapshot, ref pe32));

				// Fix for recursive enum problem: The list (snapshot) have been changed while enumerating them!
				// So close the process handles after the entire enum loop.
				foreach (var k in pkill)
				{
					// Exit code uint.MaxValue marks the process as forcibly ended.
					if (NativeMethods.TerminateProcess(k, uint.MaxValue))
						++nKilled;
					NativeMethods.CloseHandle(k);
				}
				return nKilled;
			}
			catch
			{
			}
			finally
			{
				if (hSnapshot != NativeMethods.INVALID_HANDLE_VALUE)
					NativeMethods.CloseHandle(hSnapshot);
			}
			return nKilled;
		}
		/// <summary>
		/// Kills all processed by process names.
		/// </summary>
		/// <param name="names">The ansi names. Format: "process.exe".</param>
		/// <param name="killedNames">The killed names list..</param>
		/// <returns>The number of killed processes.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static int KillProcessedByNames(List<string> names, List<string> killedNames)
		{
			killedNames.Clear();
			IntPtr hSnapshot = NativeMethods.CreateToolhelp32Snapshot(NativeMethods.SnapshotCreationFlags.PROCESS, 0);
			if (hSnapshot == NativeMethods.INVALID_HANDLE_VALUE)
				return 0;
			try
			{
				var pe32 = new NativeMethods.PROCESSENTRY32
				{
					dwSize = (UInt32)Marshal.SizeOf(typeof(NativeMethods.PROCESSENTRY32))
				};

				if (!NativeMethods.Process32First(hSnapshot, ref pe32))
					return 0;

				// Loop through the snapshot.
				do
				{
					// Open real process and kill it.
					IntPtr hKilled = NativeMethods.OpenProcess(NativeMethods.PROCESS_QUERY_INFORMATION | NativeMethods.PROCESS_TERMINATE, false, pe32.th32ProcessID);
					if (hKilled != IntPtr.Zero)
					{
						for (int i = 0; i < names.Count; ++i)
						{
							var name = names[i];
							if (name.Equals(pe32.szExeFile, StringComparison.InvariantCultureIgnoreCase))
							{
								if (NativeMethods.TerminateProcess(hKilled, uint.MaxValue))
								{
									killedNames.Add(name);
								}
								// Only the first matching name counts per process.
								break;
							}
						}
						NativeMethods.CloseHandle(hKilled);
					}
				} while (NativeMethods.Process32Next(hSnapshot, ref pe32));
				return killedNames.Count;
			}
			catch
			{
			}
			finally
			{
				if (hSnapshot != NativeMethods.INVALID_HANDLE_VALUE)
					NativeMethods.CloseHandle(hSnapshot);
			}
			return killedNames.Count;
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetCpuIdAsString()
		{
			return GetCpuId().ToString("X16");
		}
		
		/// <summary>
		/// Returns 0 on any failure.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static UInt64 GetCpuId()
		{
			try
			{
				byte[] FnPtr = IntPtr.Size == 4 ?
					new Byte[] { 0x55, 0x89, 0xE5, 0x57, 0x8B, 0x7D, 0x10, 0x6A, 0x01, 0x58, 0x53, 0x0F, 0xA2, 0x89, 0x07, 0x89,
							0x57, 0x04, 0x5B, 0x5F, 0x89, 0xEC, 0x5D, 0xC2, 0x10, 0x00 } : /*x86*/
					new Byte[] { 0x53, 0x48, 0xC7, 0xC0, 0x01, 0x00, 0x00, 0x00, 0x0F, 0xA2, 0x41, 0x89, 0x00, 0x41, 0x89, 0x50, 0x04, 0x5B, 0xC3 }; /*x64*/

				Byte[] OpCode = new Byte[8];
				Int32 flOldProtect;
				GCHandle hFn = GCHandle.Alloc(FnPtr, GCHandleType.Pinned);
				try
				{
					if (!NativeMethods.VirtualProtect(FnPtr, (IntPtr)FnPtr.Length, NativeMethods.PAGE_EXECUTE_READWRITE, out flOldProtect))
						return 0;
					if (NativeMethods.CallWindowProcW(FnPtr, IntPtr.Zero, 0, OpCode, (IntPtr)OpCode.Length) == IntPtr.Zero)
						return 0;
					return BitConverter.ToUInt64(OpCode, 0);
				}
				finally
				{
					hFn.Free();
				}
			}
			catch
			{
			}
			return 0;
		}

		/// <summary>
		/// Expands 8.3 short names. The input path is returned unchanged on failure.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetLongPathName(string path)
		{
			if (path.IsNullOrEmpty())
				return path;
			StringBuilder longPath = new StringBuilder(4096);
			int result = NativeMethods.GetLongPathName(path, longPath, longPath.Capacity);
			if (result <= 0)
				return path; // Error!
			// A result below capacity is the length copied. Otherwise it is the size needed,
			// including the terminator, and the call is retried with that size.
			if (result < longPath.Capacity)
				return longPath.ToString(0, result);

			longPath = new StringBuilder(result); // just allocate minimum needed.
			result = NativeMethods.GetLongPathName(path, longPath, longPath.Capacity);
			return longPath.ToString(0, result);
		}
		
		/// <summary>
		/// True when the locale's measurement system is 1 (U.S.). LOCALE_RETURN_NUMBER writes a
		/// number, and the return value is the count of characters written, which must be 2 for a
		/// DWORD.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsUSMeasurementSystem(bool systemDefault)
		{
			UInt32 iMeasure = 0;

			return NativeMethods.GetLocaleInfo((IntPtr)(systemDefault ? NativeMethods.LANG_SYSTEM_DEFAULT : NativeMethods.LANG_USER_DEFAULT),
				NativeMethods.LCTYPE.LOCALE_IMEASURE | NativeMethods.LCTYPE.LOCALE_RETURN_NUMBER, ref iMeasure, 0x00000004) == 0x00000002 // Size must be of Int32? (we are using UInt32).
				&& iMeasure == 1;
		}

		#region Browse folder dialog and their classes.

		public class BrowseFolderDialog
		{
			public const Int32 BFFM_INITIALIZED = 1;
			public const Int32 BFFM_SELCHANGED = 2;
			public const Int32 BFFM_SETSELECTIONW = 0x0400 + 103; // WM_USER + 103
			public const Int32 BFFM_SETSTATUSTEXTW = 0x0400 + 104; // WM_USER + 104

			public const Int32 GW_HWNDNEXT = 2;
			public const Int32 GW_CHILD = 5;

			#region dll imports

			[DllImport("shell32.dll", CharSet = CharSet.Unicode)]
			private static extern IntPtr SHBrowseForFolderW(ref BROWSEINFO p0);

			[DllImport("shell32.dll", CharSet = CharSet.Auto)]
			public static extern Boolean SHGetPathFromIDListW(IntPtr pidl, IntPtr pszPath);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			public static extern Boolean SetWindowTextW(IntPtr hwnd, String lpString);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			public static extern Int32 GetWindowTextW(IntPtr hWnd, StringBuilder lpWindowText, Int32 nMaxCount);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			private static extern IntPtr SetFocus(IntPtr hWnd);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			private static extern IntPtr GetWindow(IntPtr hWnd, UInt32 uCmd);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			private static extern Int32 GetClassName(IntPtr hWnd, StringBuilder lpClassName, Int32 nMaxCount);

			#endregion
			#region structs, delegates and enums

			[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
			struct BROWSEINFO
			{
				public IntPtr hwndOwner;  // HWND
				public IntPtr pidlRoot;   // PCIDLIST_ABSOLUTE
				public IntPtr pszDisplayName;  // Return display name of item selected.
				[MarshalAs(UnmanagedType.LPTStr)]
				public String lpszTitle;       // Text to go in the banner over the tree.
				public UInt32 ulFlags;       // Flags that control the return stuff
				public BrowseCallbackProc lpfn;          // Callback fn.
				public IntPtr lParam;          // Extra info that's passed back in callbacks.
				public Int32 iImage;           // output var: where to return the Image index.
			}

			public delegate Int32 BrowseCallbackProc(IntPtr hWnd, Int32 uMsg, IntPtr lParam, IntPtr lpData);

			[Flags]
			public enum BrowseInfoFlags : uint
			{
				BIF_RETURNONLYFSDIRS = 0x00000001,  // For finding a folder to start document searching
				BIF_DONTGOBELOWDOMAIN = 0x00000002,  // For starting the Find Computer
				BIF_STATUSTEXT = 0x00000004,  // Top of the dialog has 2 lines of text for BROWSEINFO.lpszTitle and one line if
											  // this flag is set.  Passing the message 
											  // BFFM_SETSTATUSTEXTA to the hwnd can set the
											  // rest of the text.  This is not used with 
											  // BIF_USENEWUI and BROWSEINFO.lpszTitle gets all three lines of text.
				BIF_RETURNFSANCESTORS = 0x00000008,
				BIF_EDITBOX = 0x00000010,   // Add an editbox to the dialog
				BIF_VALIDATE = 0x00000020,   // insist on valid result (or CANCEL)
				BIF_NEWDIALOGSTYLE = 0x00000040,   // Use the new dialog layout with the ability to resize
												   // Caller needs to call OleInitialize() before using this API
				BIF_BROWSEINCLUDEURLS = 0x00000080,   // Allow URLs to be displayed or entered. (Requires BIF_USENEWUI)
				BIF_USENEWUI = (BIF_NEWDIALOGSTYLE | BIF_EDITBOX),   // Use the new dialog layout with the ability to resize
																	 // Caller needs to call OleInitialize() before using this API.
				BIF_UAHINT = 0x00000100,   // Add a UA hint to the dialog, in place of the edit box. May not be combined with BIF_EDITBOX
				BIF_NONEWFOLDERBUTTON = 0x00000200,   // Do not add the "New Folder" button to the dialog.  Only applicable with BIF_NEWDIALOGSTYLE.
				BIF_NOTRANSLATETARGETS = 0x00000400,   // don't traverse target as shortcut
				BIF_BROWSEFORCOMPUTER = 0x00001000,   // Browsing for Computers.
				BIF_BROWSEFORPRINTER = 0x00002000,   // Browsing for Printers
				BIF_BROWSEINCLUDEFILES = 0x00004000,   // Browsing for Everything
				BIF_SHAREABLE = 0x00008000,   // sharable resources displayed (remote shares, requires BIF_USENEWUI)
				BIF_BROWSEFILEJUNCTIONS = 0x00010000, // Allow folder junctions like zip files or libraries to be browsed
			};

			#endregion

			#region private vars region

			private string _selectedPath, _dialogTitle, _description;
			private IntPtr _parent, _hwndDialog;
			private BrowseInfoFlags _flags = BrowseInfoFlags.BIF_RETURNONLYFSDIRS | BrowseInfoFlags.BIF_EDITBOX | BrowseInfoFlags.BIF_NEWDIALOGSTYLE | BrowseInfoFlags.BIF_BROWSEFILEJUNCTIONS;
			private Boolean _addFileTypesControl;
			private string _fileTypes;
			private WindowProcDelegate _browseCtrlWndProc, _oldBrowseCtrlWndProc;

			// Windows theme style (version 6.0 / Vista).
			public const Int32 TV_FIRST = 0x1100;
			public const Int32 TVM_EXPAND = (TV_FIRST + 2);
			public const Int32 TVM_GETNEXTITEM = (TV_FIRST + 10);
			public const Int32 TVM_SELECTITEM = (TV_FIRST + 11);
			public const Int32 TVGN_CARET = 0x0009;
			public const Int32 TVGN_FIRSTVISIBLE = 0x0005;
			public const Int32 TVE_EXPAND = 0x0002;

			private IntPtr _winExplTreeView;		// Control handle.
			private IntPtr _winExplBrowserFrm;		// Control handle.
			private IntPtr _editBoxFileTypes;		// Control handle.
			private IntPtr _comboEditFileTypes;		// Control handle.

			#endregion

			/// <summary>
			/// The setter swaps "\/" for "\". A null value throws here.
			/// </summary>
			public string SelectedPath { get { return _selectedPath; } set { _selectedPath = value.Replace("\\/", "\\"); } }
			public string DialogTitle { get { return _dialogTitle; } set { _dialogTitle = value; } }
			public string Description { get { return _description; } set { _description = value; } }
			public IntPtr Parent { get { return _parent; } set { _parent = value; } }
			public BrowseInfoFlags Flags { get { return _flags; } set { _flags = value; } }

			/// <summary>
			/// Set and gets, dialog attach a file type sub window.
			/// </summary>
			/// <value>
			///   <c>true</c> if [add file types control]; otherwise, <c>false</c>.
			/// </value>
			public Boolean AddFileTypesControl { get { return _addFileTypesControl; } set { _addFileTypesControl = value; } }
			/// <summary>
			/// Gets and sets file type extentions for the browse dialog. 
			/// Use following format:
			/// *.ext1; *.ext2 or *.ext1;*.ext2. Have to be set before call ShowDialog.
			/// </summary>
			/// <value>The selected file types.</value>
			public String FileTypes { get { return _fileTypes; } set { _fileTypes = value; } }

			[MethodImpl(MethodImplOptions.NoInlining)]
			public BrowseFolderDialog()
			{
			}

			/// <summary>
			/// Run the windows common dialog.
			/// </summary>
			/// <returns>True if a new folder was selected and closed with the OK
			/// button by the user. False otherwise.</returns>
			[MethodImpl(MethodImplOptions.NoInlining)]
			public Boolean ShowDialog()
			{
				Boolean result = false;
				IntPtr ret = IntPtr.Zero;
				IntPtr pNamePtr = IntPtr.Zero;
				// The GCHandle lets the static callback find this instance through lParam. It is
				// freed in finally, after SHBrowseForFolderW has returned.
				var gch = GCHandle.Alloc(this);
				BROWSEINFO bi = new BROWSEINFO();

				try
				{
					// fill in the parameters...
					bi.lpszTitle = this.Description;
					bi.hwndOwner = this.Parent;
					bi.ulFlags = (UInt32)this.Flags;
					// Buffer of MAX_PATH wide characters for the display name the shell writes. It is always
					// freed in finally.
					bi.pszDisplayName = Marshal.AllocHGlobal(260 * sizeof(char));
					// The delegate is kept in bi for the length of the call, which is the only
					// time the shell calls back.
					bi.lpfn = new BrowseCallbackProc(BrowseCallback);
					bi.lParam = (IntPtr)gch;

					// The call is modal. BFFM_* callbacks arrive on this thread before it returns.
					ret = SHBrowseForFolderW(ref bi);
					if (ret != IntPtr.Zero)
					{
						// convert the ID to a valid path...
						pNamePtr = Marshal.AllocHGlobal(4096);
						if (SHGetPathFromIDListW(ret, pNamePtr))
						{
							this.SelectedPath = Marshal.PtrToStringAuto(pNamePtr);
							result = true;
						}
					}
				}
				catch
				{
				}
				finally
				{
					// The PIDL from SHBrowseForFolderW is owned by the caller and is freed with
					// the COM allocator.
					if (ret != IntPtr.Zero)
						Marshal.FreeCoTaskMem(ret);
					if (pNamePtr != IntPtr.Zero)
						Marshal.FreeHGlobal(pNamePtr);
					Marshal.FreeHGlobal(bi.pszDisplayName);
					gch.Free();

					// After the dialog is gone, the subclass delegates are dropped.
					_browseCtrlWndProc = null;
					_oldBrowseCtrlWndProc = null;
				}
				return result;
			}
			
			/// <summary>
			/// Static entry point for the shell. It recovers the instance from the GCHandle passed
			/// as lpData. It always returns 0.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private static Int32 BrowseCallback(IntPtr hWnd, Int32 uMsg, IntPtr lParam, IntPtr lpData)
			{
				var me = (GCHandle.FromIntPtr(lpData).Target as BrowseFolderDialog);
				me?.OnBrowseMessage(hWnd, uMsg, lParam);
				return 0;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			private Int32 OnBrowseMessage(IntPtr hWnd, Int32 uMsg, IntPtr lParam)
			{
				// The first message tells us the dialog window handle. It is kept for later
				// SendMessage calls.
				if (_hwndDialog == IntPtr.Zero)
					_hwndDialog = hWnd;

				switch (uMsg)
				{
					case BFFM_INITIALIZED:
						OnDialogInitialized();
						break;

					// The tree view is re-scrolled and focused once, on the first selection change
					// after init. Clearing the handle afterwards stops this on later changes.
					case BFFM_SELCHANGED:
						// Select default folder on the treeview control again after explorer has been loaded sub items.
						if (_winExplTreeView != IntPtr.Zero)
						{
							ScrollToSelectedItem();
							
							// Set the focus to the tree view.
							SetFocus(_winExplTreeView);
							_winExplTreeView = IntPtr.Zero;
						}
						break;
				}
				return 0;
			}
			/// <summary>
			/// Walks the dialog's direct children and finds controls by class name and control ID.
			/// The tree view sits one level deeper, inside a child "#32770" dialog.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private void OnDialogInitialized()
			{
				StringBuilder buf = new StringBuilder(512);
				{
					var child = GetWindow(_hwndDialog, GW_CHILD);
					while (child != IntPtr.Zero)
					{
						// 256 fits within the 512-character buffer.
						GetClassName(child, buf, 256);
						string strCls = buf.ToString();
						if (strCls == "Button")
						{
							var id = NativeMethods.GetDlgCtrlID(child);
							// The control ID is a fixed value the dialog template uses for this
							// button. Matching depends on it.
							if (id == 14148)
								_winExplBrowserFrm = child;
						}
						else if (strCls == "Edit")
						{
							var id = NativeMethods.GetDlgCtrlID(child);
							if (id == 14146)
								_editBoxFileTypes = child;
						}
						else if (strCls == "#32770")
						{
							var child1 = GetWindow(child, GW_CHILD);
							while (child1 != IntPtr.Zero)
							{
								GetClassName(child1, buf, 256);
								string strCls1 = buf.ToString();
								if (strCls1 == "SysTreeView32")
								{
									_winExplTreeView = child1;
									break;
								}
								child1 = GetWindow(child1, GW_HWNDNEXT);
							}
						}
						child = GetWindow(child, GW_HWNDNEXT);
					}
				}
				// The extra control is placed relative to the button and edit box found above.
				if (AddFileTypesControl)
				{
					CreateFileTypesControl();
				}

				if (!DialogTitle.IsNullOrEmpty())
					SetWindowTextW(_hwndDialog, DialogTitle);
				if (!SelectedPath.IsNullOrEmpty())
				{
					// Selection, status text and scrolling need the dialog window, so they are
					// done here rather than before the dialog is shown.
					SetSelection(SelectedPath);
					SetStatusText(SelectedPath);
					ScrollToSelectedItem();
				}
			}
			/// <summary>
			/// Creates a "Button" window with the same styles as the found button, parented to the
			/// edit box and showing FileTypes as its text. It then subclasses the dialog so that
			/// WM_SIZE can keep the new control sized.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private void CreateFileTypesControl()
			{
				// Subclass window procedure for dialog's window message handler purpose, so that as soon as the control has been resizes itself, we can listen to the message
				// and resize (move) our additional controls as well.
				//
				NativeMethods.RECT rcButton;
				NativeMethods.RECT rcEdit;
				NativeMethods.GetWindowRect(_winExplBrowserFrm, out rcButton);
				NativeMethods.GetWindowRect(_editBoxFileTypes, out rcEdit);

				// Use the dialog's font for the new control.
				IntPtr hWndFont = NativeMethods.SendMessage(_hwndDialog, NativeMethods.WM_GETFONT, (IntPtr)0, (IntPtr)0);
				// The new control starts just right of the Description text, with 8 pixels of gap,
				// measured in the dialog's font.
				var contextSize = Win32.GetTextSize(Description, hWndFont);

				_comboEditFileTypes = NativeMethods.CreateWindowExW(
					(UInt32)NativeMethods.GetWindowLong(_winExplBrowserFrm, NativeMethods.GWL_EXSTYLE),
					"Button", FileTypes,
					(UInt32)NativeMethods.GetWindowLong(_winExplBrowserFrm, NativeMethods.GWL_STYLE),
					contextSize.Item1 + 8, (rcEdit.Height() - rcButton.Height()) / 2, 32, rcButton.Height(),
					_editBoxFileTypes, IntPtr.Zero, (IntPtr)NativeMethods.GetWindowLong(_winExplBrowserFrm, NativeMethods.GWL_HINSTANCE), IntPtr.Zero);
				NativeMethods.SendMessage(_comboEditFileTypes, NativeMethods.WM_SETFONT, hWndFont, IntPtr.Zero);

				// Do subclass.
				{
					// The delegate is stored in a field so it is not collected while the native
					// window still calls through it.
					_browseCtrlWndProc = new WindowProcDelegate(DialogWndProc);
					_oldBrowseCtrlWndProc = Win32.SubclassWindow(_hwndDialog, _browseCtrlWndProc);
					// A posted WM_SIZE runs the layout once through the new window procedure,
					// before the user resizes anything.
					NativeMethods.PostMessage(_hwndDialog, NativeMethods.WM_SIZE, 0, 0);
				}
			}
			/// <summary>
			/// Subclassed dialog procedure. It keeps the extra control's text and layout in step,
			/// then always chains to the previous procedure.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private IntPtr DialogWndProc(IntPtr hWnd, int uMsg, IntPtr wParam, IntPtr lParam)	// WndProc.
			{
				switch (uMsg)
				{
					// The control's text is copied back into FileTypes before the window goes
					// away, because the caller reads it after ShowDialog.
					case NativeMethods.WM_DESTROY:
						StringBuilder text = new StringBuilder(1024);
						GetWindowTextW(_comboEditFileTypes, text, text.Capacity);
						FileTypes = text.ToString();
						break;

					case NativeMethods.WM_SIZE:
						// Reposition the button.
						NativeMethods.RECT rcCbo;
						NativeMethods.GetWindowRect(_comboEditFileTypes, out rcCbo);
						// The new control's rectangle is taken in its parent's (the edit box's)
						// coordinates. The edit box's rectangle is taken in dialog coordinates.
						NativeMethods.ScreenToClient(_editBoxFileTypes, ref rcCbo);

						NativeMethods.RECT rcEdit;
						NativeMethods.GetWindowRect(_editBoxFileTypes, out rcEdit);
						NativeMethods.ScreenToClient(_hwndDialog, ref rcEdit);

						// The width stretches the control to the right edge of the edit box,
						// leaving a 1-pixel margin.
						NativeMethods.MoveWindow(_comboEditFileTypes, rcCbo.left, rcCbo.top, rcEdit.right - (rcEdit.left + rcCbo.left + 1), rcCbo.Height(), true);
						break;
				}
				return _oldBrowseCtrlWndProc(hWnd, uMsg, wParam, lParam); // Call the next handler now in the control proc/handler chain.
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			private void SetSelection(string path)
			{
				// wParam 1 tells BFFM_SETSELECTIONW that the lParam is a path string, not a PIDL.
				NativeMethods.SendMessage(_hwndDialog, BFFM_SETSELECTIONW, (IntPtr)1, path);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			private void SetStatusText(string path)
			{
				NativeMethods.SendMessage(_hwndDialog, BFFM_SETSTATUSTEXTW, (IntPtr)0, path);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			private void ScrollToSelectedItem()
			{
				if (_winExplTreeView != IntPtr.Zero)
				{
					// Get the current selected tree node item.
					IntPtr hItem = IntPtr.Zero;
					hItem = NativeMethods.SendMessage(_winExplTreeView, TVM_GETNEXTITEM, (IntPtr)TVGN_CARET, hItem);
					if (hItem != IntPtr.Zero)
					{
						// TVGN_FIRSTVISIBLE scrolls the item to the top of the tree. TVE_EXPAND
						// then opens it.
						NativeMethods.SendMessage(_winExplTreeView, TVM_SELECTITEM, (IntPtr)TVGN_FIRSTVISIBLE, hItem); // Scroll to selected item.
						NativeMethods.SendMessage(_winExplTreeView, TVM_EXPAND, (IntPtr)TVE_EXPAND, hItem); // Expand selected item.
					}
				}
			}
		}

		#endregion
		#region Vista single folder common dialog helper classes.

		public partial class VistaFolderBrowser
		{
			public enum DialogResult
			{
				OK,
				Cancel,
				Abort
			}

			[DllImport("shell32.dll", CharSet = CharSet.Unicode)]
			private static extern Int32 SHCreateShellItem(IntPtr pidlParent, IntPtr psfParent, IntPtr pidl, out IShellItem ppsi);

			#region COM interface definitions

			[ComImport]
			[Guid("42f85136-db7e-439c-85f1-e4075d135fc8")]
			[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
			private interface IFileOpenDialog
			{
				[MethodImpl(MethodImplOptions.PreserveSig)]
				UInt32 Show([In] IntPtr parent); // IModalWindow

				void SetFileTypes();  // not fully defined

				void SetFileTypeIndex([In] UInt32 iFileType);

				void GetFileTypeIndex(out UInt32 piFileType);

				void Advise(); // not fully defined

				void Unadvise();

				void SetOptions([In] FOS fos);

				void GetOptions(out FOS pfos);

				void SetDefaultFolder(IShellItem psi);

				void SetFolder(IShellItem psi);

				void GetFolder(out IShellItem ppsi);

				void GetCurrentSelection(out IShellItem ppsi);

				void SetFileName([In, MarshalAs(UnmanagedType.LPWStr)] String pszName);

				void GetFileName([MarshalAs(UnmanagedType.LPWStr)] out String pszName);

				void SetTitle([In, MarshalAs(UnmanagedType.LPWStr)] String pszTitle);

				void SetOkButtonLabel([In, MarshalAs(UnmanagedType.LPWStr)] String pszText);

				void SetFileNameLabel([In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void GetResult(out IShellItem ppsi);

				void AddPlace(IShellItem psi, Int32 alignment);

				void SetDefaultExtension([In, MarshalAs(UnmanagedType.LPWStr)] String pszDefaultExtension);

				void Close(Int32 hr);  // not fully defined

				void SetClientGuid();  // not fully defined

				void ClearClientData();

				void SetFilter([MarshalAs(UnmanagedType.Interface)] IntPtr pFilter);  // not fully defined

				void GetResults([MarshalAs(UnmanagedType.Interface)] out IntPtr ppenum); // not fully defined

				void GetSelectedItems([MarshalAs(UnmanagedType.Interface)] out IntPtr ppsai); // not fully defined
			}

			[ComImport]
			[Guid("8016b7b3-3d49-4504-a0aa-2a37494e606f")]
			[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
			private interface IFileDialogCustomize : IFileOpenDialog
			{
				void EnableOpenDropDown([In] Int32 dwIDCtl);

				void AddMenu([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void AddPushButton([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void AddComboBox([In] Int32 dwIDCtl);

				void AddRadioButtonList([In] Int32 dwIDCtl);

				void AddCheckButton([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel, [In] Boolean bChecked);

				void AddEditBox([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszText);

				void AddSeparator([In] Int32 dwIDCtl);

				void AddText([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszText);

				void SetControlLabel([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void GetControlState([In] Int32 dwIDCtl, out CDCONTROLSTATEF pdwState);

				void SetControlState([In] Int32 dwIDCtl, [In] CDCONTROLSTATEF dwState);

				void GetEditBoxText([In] Int32 dwIDCtl, [Out] IntPtr ppszText);

				void SetEditBoxText([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszText);

				void GetCheckButtonState([In] Int32 dwIDCtl, out Boolean pbChecked);

				void SetCheckButtonState([In] Int32 dwIDCtl, [In] Boolean bChecked);

				void AddControlItem([In] Int32 dwIDCtl, [In] Int32 dwIDItem, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void RemoveControlItem([In] Int32 dwIDCtl, [In] Int32 dwIDItem);

				void RemoveAllControlItems([In] Int32 dwIDCtl);

				void GetControlItemState([In] Int32 dwIDCtl, [In] Int32 dwIDItem, out CDCONTROLSTATEF pdwState);

				void SetControlItemState([In] Int32 dwIDCtl, [In] Int32 dwIDItem, [In] CDCONTROLSTATEF dwState);

				void GetSelectedControlItem([In] Int32 dwIDCtl, out Int32 pdwIDItem);

				void SetSelectedControlItem([In] Int32 dwIDCtl, [In] Int32 dwIDItem);

				void StartVisualGroup([In] Int32 dwIDCtl, [In, MarshalAs(UnmanagedType.LPWStr)] String pszLabel);

				void EndVisualGroup();

				void MakeProminent([In] Int32 dwIDCtl);
			}

			[ComImport]
			[Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")]
			[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
			private interface IShellItem
			{
				void BindToHandler(); // not fully defined

				void GetParent(); // not fully defined

				void GetDisplayName([In] SIGDN sigdnName, [MarshalAs(UnmanagedType.LPWStr)] out String ppszName);

				void GetAttributes(); // not fully defined

				void Compare(); // not fully defined
			}

			#endregion
			#region interface constants, variable etc.

			private String _folderPath;
			private String _title;
			private String _filterLabel;
			private String _filter;
			private String _selectedFilter;
			private String _allFilesText = "All Files";

			#endregion
			#region properties

			public String FolderPath
			{
				get
				{
					return _folderPath;
				}
				set
				{
					_folderPath = value;
				}
			}
			public String Title
			{
				get
				{
					return _title;
				}
				set
				{
					_title = value;
				}
			}
			public String FilterLabel
			{
				get
				{
					return _filterLabel;
				}
				set
				{
					_filterLabel = value;
				}
			}
			public String Filter
			{
				get
				{
					return _filter;
				}
				set
				{
					_filter = value;
				}
			}
			public String SelectedFilter
			{
				get
				{
					return _selectedFilter;
				}
				set
				{
					_selectedFilter = value;
				}
			}
			public String AllFilesText
			{
				get
				{
					return _allFilesText;
				}
				set
				{
					_allFilesText = value;
				}
			}

			#endregion
			#region ShowDialog method

			/// <summary>
			/// Shows the shell folder picker. A custom file-type combo box is added only when
			/// Filter and FilterLabel are both non-empty. Cancel is told apart from other failures
			/// by the HRESULT that Show returns.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			public DialogResult ShowDialog(IntPtr owner)
			{
				var dialog = (IFileOpenDialog)new FileOpenDialog();
				try
				{
					IFileDialogCustomize fileDlgCustomize = null;
					List<String> actualExt = null;
#pragma warning disable 168
					// If customization throws part way, fileDlgCustomize may already be set. The
					// picker still opens, with whatever controls were added.
					try
					{
						var customize = dialog as IFileDialogCustomize;
						if (customize != null && !Filter.IsNullOrEmpty() && !FilterLabel.IsNullOrEmpty())
						{
							fileDlgCustomize = customize;
							fileDlgCustomize.StartVisualGroup(0, "");
							fileDlgCustomize.AddText(1, FilterLabel);
							fileDlgCustomize.AddComboBox(2);

							// Filter is read as "label|pattern|label|pattern". Even positions
							// become combo entries and odd positions become patterns. For example,
							// "Text|*.txt|Word|*.doc" gives the combo items "All Files (*.*)",
							// "Text", "Word" and the patterns "*.*", "*.txt", "*.doc".
							String[] extList = Filter.Split('|').Select(s => s.Trim()).ToArray();

							// Index 0 of both lists is the "all files" entry, so combo item i
							// lines up with actualExt[i].
							var comboItems = new List<String>(new String[] { AllFilesText + " (*.*)" });
							actualExt = new List<String>(new String[] { "*.*" });
							for (var loop = 0; loop < extList.Length; loop++)
							{
								if ((loop % 2) == 0)
									comboItems.Add(extList[loop]);
								else
									actualExt.Add(extList[loop]);
							}

							for (var loop = 0; loop < comboItems.Count; loop++)
							{
								fileDlgCustomize.AddControlItem(2, loop, comboItems[loop]);
							}
							// Item 0 ("All Files") is preselected, so GetSelectedControlItem
							// returns an index into actualExt even if the user never touches the
							// combo.
							fileDlgCustomize.SetSelectedControlItem(2, 0);

							fileDlgCustomize.EndVisualGroup();
						}
					}
					catch
					{
					}
#pragma warning restore 168

					if (!Title.IsNullOrEmpty())
						dialog.SetTitle(Title);

					if (!FolderPath.IsNullOrEmpty())
					{
						IntPtr hStr = IntPtr.Zero;
						IShellItem shellItem;

						UInt32 flags = 0;
						// The path becomes a PIDL and then a shell item. The PIDL is freed with
						// FreeCoTaskMem after use, whether or not the shell item was created.
						if (NativeMethods.SHILCreateFromPath(FolderPath, out hStr, ref flags) == 0)
						{
							if (SHCreateShellItem(IntPtr.Zero, IntPtr.Zero, hStr, out shellItem) == 0)
								dialog.SetFolder(shellItem);
							Marshal.FreeCoTaskMem(hStr);
						}
					}

					// FOS_PICKFOLDERS turns the file-open dialog into a folder picker.
					dialog.SetOptions(FOS.FOS_PICKFOLDERS);

					// With no owner given, the active window becomes the parent so the dialog
					// stays modal to it.
					UInt32 hResult = dialog.Show(owner != IntPtr.Zero ? owner : NativeMethods.GetActiveWindow());
					// 0x800704C7 is HRESULT_FROM_WIN32(ERROR_CANCELLED), the code returned when
					// the user dismisses the dialog.
					if (hResult == 0x800704C7)
					{
						// User cancelled ("The operation was canceled by the user").
						return DialogResult.Cancel;
					}
					// Any other non-zero HRESULT is reported as Abort, not Cancel.
					if (hResult != 0)
					{
						// User aborted ("Exception from HRESULT: This app can't open the selected folder.")
						return DialogResult.Abort;
					}

					dialog.GetResult(out IShellItem res);
					String path;
					try
					{
						// SIGDN_DESKTOPABSOLUTEPARSING gives a full parsing path. Items without
						// such a path throw here and are reported as Cancel.
						res.GetDisplayName(SIGDN.SIGDN_DESKTOPABSOLUTEPARSING, out path);
					}
					catch
					{
						return DialogResult.Cancel;
					}
					
					FolderPath = path;

					if (fileDlgCustomize != null)
					{
						int isel;
						fileDlgCustomize.GetSelectedControlItem(2, out isel);
						// isel indexes actualExt through the alignment set up when the combo was
						// filled. Index 0 yields "*.*".
						SelectedFilter =  actualExt[(isel)];
					}

					return DialogResult.OK;
				}
				finally
				{
					// The dialog COM object is released on every path, including the early Cancel
					// and Abort returns.
					Marshal.ReleaseComObject(dialog);
				}
			}

			#endregion
		}

		#endregion
		#region OLE automation helper class

		/// <summary>
		/// OLE automation helper class
		/// </summary>
		public class OLEAutomationHelper
		{
			#region Private members

			private Logger logger; // pointer to logger
			#endregion
			#region Public members

			public string applicationPath;
			public string progId;

			#endregion
			#region Constructor/Destructor

			/// <summary>
			/// Public class constructor
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			public OLEAutomationHelper(string progId, Logger log = null)
			{
				this.progId = progId;
				this.logger = log;
			}

			#endregion

			/// <summary>
			/// Converts the ProgID to a CLSID and then to its "{...}" string form, for the registry
			/// lookups.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private bool GetClsidString(ref string result)
			{
				Guid clsid = new Guid();
				if (!GetClsid(ref clsid)) return false;

				// Get CLSID in hexadecimal form
				if (NativeMethods.FAILED(NativeMethods.StringFromCLSID(ref clsid, ref result)))
				{
					logger?.Error("OLEAutomationHelper: Failed to convert CLSID to application path.");
					return false;
				}

				return true;
			}
			/// <summary>
			/// Reads the default value of LocalServer32 and, if that is empty, InprocServer32 under
			/// the CLSID in the given registry view. It returns null or empty when nothing is
			/// found.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private string GetServerPath(string crRes, RegistryView regView/*Microsoft.Win32.RegistryView.Registry64*/)
			{
				string key = @"CLSID\" + crRes + @"\LocalServer32";

				string loc = Utils.Win32.RegGetValue(RegistryHive.ClassesRoot, key, "", "", regView) as string;
				if (!loc.IsNullOrEmpty())
					return loc;

				key = @"CLSID\" + crRes + @"\InprocServer32";

				loc = Utils.Win32.RegGetValue(RegistryHive.ClassesRoot, key, "", "", regView) as string;
				if (!loc.IsNullOrEmpty())
					return loc;

				key = @"CLSID\" + crRes + @"\LocalServer32";

				return Utils.Win32.RegGetValue(RegistryHive.ClassesRoot, key, "", "", regView) as string;
			}

			/// <summary>
			/// Gets the application path
			/// </summary>
			/// <returns>success True or False</returns>
			[MethodImpl(MethodImplOptions.NoInlining)]
			public bool GetApplicationPath()
			{
				if (!IsValid())
				{
					logger?.Error("OLEAutomationHelper: OLE automation helper info invalid");
					return false;
				}
				string clsid = "";
				if (!GetClsidString(ref clsid))
					return false;

				// Obtain the path to the app from the CLSID
				applicationPath = GetServerPath(clsid, RegistryView.Registry64);
				if (applicationPath.IsNullOrEmpty())
				{
					applicationPath = GetServerPath(clsid, RegistryView.Registry32);
					if (applicationPath.IsNullOrEmpty())
					{
						logger?.Error("OLEAutomationHelper: Failed to open HKEY_CLASSES_ROOT\\SOFTWARE\\Classes\\CLSID\\" + clsid + @"\LocalServer32 registry key!");
						return false;
					}
				}

				// Strip any command line args: Space separated up to the first "/"
				int slashIndex = applicationPath.IndexOf('/');
				if (slashIndex != -1)
					applicationPath = applicationPath.Remove(slashIndex);

				// Tidy up
				applicationPath = applicationPath.Trim();
				if (applicationPath.IsNullOrEmpty()) // Is string empty or null?
					return false;

				// Only one leading and one trailing quote are removed, after trimming.
				if (applicationPath[0] == '\"') // Check for quotes and strip
					applicationPath = applicationPath.Remove(0, 1);

				if (applicationPath.EndsWith("\""))
					applicationPath = applicationPath.Remove(applicationPath.Length - 1, 1);

				return true;
			}

			/// <summary>
			/// Gets the helper's CLSID
			/// </summary>
			/// <param name="clsid">Reference to a clsid structure</param>
			/// <returns>success True or False</returns>
			[MethodImpl(MethodImplOptions.NoInlining)]
			public bool GetClsid(ref Guid clsid)
			{
				if (!IsValid())
				{
					logger?.Error("OLEAutomationHelper: OLE automation helper info invalid");
					return false;
				}

				if (!GetClsidFromProgId(progId, ref clsid, logger))
				{
					logger?.Error("OLEAutomationHelper: Failed to obtain CLSID for '" + progId + "'");
					return false;
				}
				return true;
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			public bool IsValid()
			{
				return !progId.IsNullOrEmpty();
			}

			/// <summary>Resolves the CLSID of a ProgID, falling back to its current version.</summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private static bool GetClsidFromProgId(string progId, ref Guid clsid, Logger log) 
			{
				int result = NativeMethods.CLSIDFromProgID(progId, out clsid);
				if (NativeMethods.SUCCEEDED(result))
				{
					return true;
				}
				log?.Error(string.Format("CONumber Bridge: Failed to obtain CLSID for '{0}'. CLSIDFromProgID fail code: {1}", progId, result));

				// This may be a version independant guid, so look for the current version
				string r = "";
				try
				{
					// Registry.GetValue returns null when the key is missing. That is handled by
					// the empty check below.
					r = Microsoft.Win32.Registry.GetValue(Microsoft.Win32.Registry.ClassesRoot + @"\" + progId + @"\CurVer", "", "") as string;
				}
				catch
				{
				}
				if (string.IsNullOrEmpty(r))
				{
					log?.Error("OLEAutomationHelper: Failed to obtain version specific registry key");
					return false;
				}

				// A CurVer value that is not a "{...}" GUID string makes CLSIDFromString fail, and
				// false is returned.
				return (NativeMethods.CLSIDFromString(r, out clsid) == 0);
			}
		}

		#endregion
	}

	#endregion
}
