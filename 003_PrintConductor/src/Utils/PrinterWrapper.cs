using System;
using System.Linq;
using System.Collections.Generic;
using Utils;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using Microsoft.Win32;

namespace Utils
{
	/// <summary>
	/// Managed wrappers over the spooler and DEVMODE APIs. Methods never throw: failures surface as
	/// false, null or an empty string, and the detail goes into errorDetails where that parameter
	/// exists.
	/// </summary>
	public static class PrinterWrapper
	{
		/// <summary>
		/// Checks if there are any installed printers with settings and a driver.
		/// There may be "phantom" printers that have no printer settings or driver.
		/// These are not included.
		/// </summary>
		/// <returns>True if any printers are installed and ready for use.</returns>
		/// <remarks>
		/// MANAGED METHOD
		/// Remember to keep unmanaged and managed code in sync when changing this!</remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool HasInstalledPrinters()
		{
		    // Enumerating printers can throw when the spooler is down, and that case counts as
		    // having no printers.
		    try
		    {
				return System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0;
		    }
		    catch { }
		    return false;
		}

		/// <summary>
		/// Gets the friendly names of all installed printers.
		/// </summary>
		/// <returns>The names of all installed printers.</returns>
		/// <remarks>
		/// MANAGED METHOD
		/// Remember to keep unmanaged and managed code in sync when changing this!</remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<string> GetInstalledPrinters()
		{
			try
			{
				// The list is sorted so callers get a stable alphabetical order. On any exception
				// the method returns null, not an empty list, so callers must check for null.
				List<string> l = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Cast<string>().ToList();
				l.Sort();
				return l;
			}
			catch { }
			return null;
		}

		/// <summary>
		/// Gets the system default printer.
		/// </summary>
		/// <returns>The system default printer.</returns>
		/// <remarks>
		/// MANAGED METHOD
		/// Remember to keep unmanaged and managed code in sync when changing this!</remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetDefaultPrinter()
		{
		    try
		    {
				System.Drawing.Printing.PrinterSettings ps = new System.Drawing.Printing.PrinterSettings();

				// Each installed name is tried in turn until one reports IsDefaultPrinter. If
				// there is none, or enumeration fails, the result is an empty string, never null.
				foreach (string printerName in System.Drawing.Printing.PrinterSettings.InstalledPrinters)
				{
					ps.PrinterName = printerName;
					if (ps.IsDefaultPrinter)
						return printerName;
				}
		    }
		    catch { }
			return "";
		}

		/// <summary>
		/// Shows the printer properties dialog.
		/// </summary>
		/// <param name="hWnd">Parent window handle for the dialog or null if modeless.</param>
		/// <param name="printerName">The printer to show. An empty string shows an error message.</param>
		/// <returns>True if user clicked OK.</returns>
		/// <remarks>
		/// MANAGED METHOD
		/// Remember to keep unmanaged and managed code in sync when changing this!</remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool PrinterPropertiesDialog(IntPtr hWnd, string printerName)
		{
			// Mode 4 makes DocumentProperties show the dialog, and a return of 1 means the user
			// pressed OK. No buffers are passed, so the chosen settings are not returned here.
			return 1 == NativeMethods.DocumentProperties(hWnd, IntPtr.Zero, printerName, IntPtr.Zero, IntPtr.Zero, 4);
		}

		/// <summary>
		/// Gets the printer properties via dialog.
		/// </summary>
		/// <param name="hWnd">Parent window handle for the Printer Properties dialog.</param>
		/// <param name="printerName">The printer name. An empty name will lead to an error.</param>
		/// <param name="printerError">An error in the configuration of the printer.</param>
		/// <param name="errorDetails">The error details associated with <paramref name="printerError"/>.</param>
		/// <param name="outDevmode">The DEVMODE structure of the new printer settings in raw format (if function returns true).</param>
		/// <returns></returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool PrinterPropertiesDialog(IntPtr hWnd, string printerName, out bool printerError, out string errorDetails, out byte[] outDevmode)
		{
			printerError = true;
			errorDetails = "";
			outDevmode = null;
			IntPtr hDevMode = IntPtr.Zero;
			try
			{
				// Mode 0 asks only for the full DEVMODE size, which includes the driver extra
				// bytes. The buffer below must be at least this large.
				int size = NativeMethods.DocumentProperties(hWnd, IntPtr.Zero, printerName, IntPtr.Zero, IntPtr.Zero, 0);
				if (size <= 0)
				{
					errorDetails = "The current default settings for printer could not be read.";
					return false;
				}
				hDevMode = Marshal.AllocHGlobal(size);

				// Mode 6 shows the dialog and writes the result into hDevMode. Any return other
				// than 1, such as Cancel, leaves outDevmode null.
				int rest = NativeMethods.DocumentProperties(hWnd, IntPtr.Zero, printerName, hDevMode, IntPtr.Zero, 6);
				// Past this point the printer was reachable, so a Cancel returns false with
				// printerError false. Only a size query failure or an exception keeps it true.
				printerError = false;
				if (rest == 1)
				{
					// User selected OK button. The default printer settings have been updated.
					outDevmode = new byte[size];
					Marshal.Copy(hDevMode, outDevmode, 0, size);
					return true;
				}
			}
			catch { }
			finally
			{
				if (hDevMode != IntPtr.Zero)
					Marshal.FreeHGlobal(hDevMode);
			}
			return false;
		}

		/// <summary>
		/// Checks if the printer spooler is running.
		/// </summary>
		/// <returns></returns>
		/// <remarks>
		/// MANAGED METHOD
		/// Remember to keep unmanaged and managed code in sync when changing this!</remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsPrinterSpoolerRunning()
		{
			// Failures can be driven by the status of the spooler service
			// We use the fastest approach using the Spooler API instead of enumerating the complicated service status
			// also returned by the API function: http://www.pinvoke.net/default.aspx/winspool.enumprinters

			UInt32 cByteNeeded = 0, cReturned = 0;
			return NativeMethods.EnumPrinters(NativeMethods.PrinterEnumFlags.PRINTER_ENUM_LOCAL | NativeMethods.PrinterEnumFlags.PRINTER_ENUM_CONNECTIONS,
				null, 4, IntPtr.Zero, 0, ref cByteNeeded, ref cReturned) || cByteNeeded > 0;
		}

		/// <summary>
		/// Gets a printer handle for a printer.
		/// </summary>
		/// <param name="printerName">The printer to open.</param>
		/// <param name="errorDetails">Error details if open printer failed.</param>
		/// <returns>The printer handle or IntPtr.Zero if failed.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static IntPtr OpenPrinter(string printerName, out string errorDetails)
		{
			errorDetails = "";
			NativeMethods.PRINTER_DEFAULTS pdef = new NativeMethods.PRINTER_DEFAULTS();
			pdef.DesiredAccess = 0x000F000C; // PRINTER_ALL_ACCESS
			// Windows 11 and later use OpenPrinter2W so the no-cache option can be passed. Older
			// systems take the plain OpenPrinter path, which has the same access-denied retry.
			bool is_win11 = (int)OSVersionInfo.VersionNumber >= 11;
			if (is_win11)
			{
				NativeMethods.PRINTER_OPTIONS options = new NativeMethods.PRINTER_OPTIONS();
				options.cbSize = (uint)Marshal.SizeOf(typeof(NativeMethods.PRINTER_OPTIONS));
				options.dwFlags = 0x00000001; // PRINTER_OPTION_NO_CACHE flag = get fresh printer status, not from cache (required for getting some custom printer variables)
				IntPtr hPrinter;
				if (NativeMethods.OpenPrinter2W(printerName, out hPrinter, ref pdef, ref options))
					return hPrinter;
				// Without admin rights PRINTER_ALL_ACCESS is denied, so the open is retried with
				// use-only access. A handle opened that way may not allow SetPrinter later.
				if (Marshal.GetLastWin32Error() == Win32.ERROR_ACCESS_DENIED) // Retry opening the printer with limited access rights.
				{
					pdef.DesiredAccess = 0x00000008; // PRINTER_ACCESS_USE
					if (NativeMethods.OpenPrinter2W(printerName, out hPrinter, ref pdef, ref options))
						return hPrinter;
				}
				errorDetails = "Failed to open printer \"" + printerName + "\": " + Win32.SysErrorMessage(Marshal.GetLastWin32Error());
				return IntPtr.Zero;
			}
			else
			{
				IntPtr hPrinter;
				if (NativeMethods.OpenPrinter(printerName, out hPrinter, ref pdef))
					return hPrinter;
				if (Marshal.GetLastWin32Error() == Win32.ERROR_ACCESS_DENIED) // Retry opening the printer with limited access rights.
				{
					pdef.DesiredAccess = 0x00000008; // PRINTER_ACCESS_USE
					if (NativeMethods.OpenPrinter(printerName, out hPrinter, ref pdef))
						return hPrinter;
				}
				errorDetails = "Failed to open printer \"" + printerName + "\": " + Win32.SysErrorMessage(Marshal.GetLastWin32Error());
				return IntPtr.Zero;
			}
		}

		/// <summary>
		/// Set the DevModes (the printer settings) of a <see cref="PrinterSettings"/> object.
		/// </summary>
		/// <param name="printerSettings">The printer settings object to set new printer settings.</param>
		/// <param name="inDevmode">The new printer settings to set.</param>
		/// <param name="setAsPrinterDefault">True to also set the new settings as printer default in the driver.</param>
		/// <param name="errorDetails">Error details if a function called from this fails.</param>
		/// <returns>True if successful.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool SetDevmode(System.Drawing.Printing.PrinterSettings printerSettings, byte[] inDevmode, bool setAsPrinterDefault, out string errorDetails)
		{
			errorDetails = "";
			IntPtr hDevMode = IntPtr.Zero;
			try
			{
				int size = NativeMethods.DocumentProperties(IntPtr.Zero, IntPtr.Zero, printerSettings.PrinterName, IntPtr.Zero, IntPtr.Zero, 0);
				// The stored bytes must match the size the current driver reports. A DEVMODE saved
				// under another driver or version would be a different size and is rejected.
				if (size <= 0 || size != inDevmode.Length)
					return false;

				hDevMode = Marshal.AllocHGlobal(size);
				Marshal.Copy(inDevmode, 0, hDevMode, size);
				// Both the printer settings and the default page settings take the same DEVMODE,
				// so page size and orientation stay consistent with the job settings.
				printerSettings.SetHdevmode(hDevMode);
				printerSettings.DefaultPageSettings.SetHdevmode(hDevMode);

				if (setAsPrinterDefault)
					return SetSettingsAsDefault(printerSettings.PrinterName, hDevMode, out errorDetails);

				return true;
			}
			catch { }
			finally
			{
				// SetHdevmode copies the data it needs from the handle, which is why this buffer
				// can be freed right after use.
				if (hDevMode != IntPtr.Zero)
					Marshal.FreeHGlobal(hDevMode);
			}
			return false;
		}

		/// <summary>
		/// Sets the printer's input DevMode as current DevMode.
		/// </summary>
		/// <param name="printerName">The printer to set the settings for.</param>
		/// <param name="inDevmode">The new printer settings.</param>
		/// <param name="errorDetails">Gets non-empty in case of an errror.</param>
		/// <remarks>
		/// See <see cref="SetSettingsAsDefault(string, IntPtr, out string)"/> for details.
		/// </remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool SetSettingsAsDefault(string printerName, byte[] inDevmode, out string errorDetails)
		{
			errorDetails = "";
			IntPtr hDevMode = IntPtr.Zero;
			IntPtr hglbDevMode = IntPtr.Zero;
			try
			{
				// The same size check as in SetDevmode applies, so only a DEVMODE that fits the
				// current driver is written.
				int size = NativeMethods.DocumentProperties(IntPtr.Zero, IntPtr.Zero, printerName, IntPtr.Zero, IntPtr.Zero, 0);
				if (size <= 0 || size != inDevmode.Length)
					return false;

				hDevMode = Marshal.AllocHGlobal(size);
				Marshal.Copy(inDevmode, 0, hDevMode, size);
				hglbDevMode = NativeMethods.GlobalLock(hDevMode);

				return SetSettingsAsDefault(printerName, hglbDevMode, out errorDetails);
			}
			catch { }
			finally
			{
				if (hglbDevMode != IntPtr.Zero)
					NativeMethods.GlobalUnlock(hglbDevMode);
				if (hDevMode != IntPtr.Zero)
					Marshal.FreeHGlobal(hDevMode);
			}
			return false;
		}

		/// <summary>
		/// Sets the printer's input DevMode as current DevMode.
		/// </summary>
		/// <param name="printerName">The printer to set the settings for.</param>
		/// <param name="hDevMode">The new printer settings.</param>
		/// <param name="errorDetails">Gets non-empty in case of an errror.</param>
		/// <remarks>
		/// <para>This function reads existing local printer settings, sets the printer device mode and writes it back.</para>
		/// <para>
		/// Error information: This function does not throw an exception and does not
		/// set the Win32 last error code.
		/// It will set <paramref name="errorDetails"/> to a (non-empty) error description on failure,
		/// however. You may also check the return value to see if the call was successful.</para>
		/// <para>MANAGED METHOD - Remember to keep unmanaged and managed code in sync when changing this!</para>
		/// </remarks>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool SetSettingsAsDefault(string printerName, IntPtr hDevMode, out string errorDetails)
		{
			errorDetails = "";
			IntPtr hPrinter = IntPtr.Zero;
			IntPtr buf = IntPtr.Zero;
			try
			{
				hPrinter = OpenPrinter(printerName, out errorDetails);
				if (hPrinter == IntPtr.Zero)
					return false;

				uint size;
				// The first call only sizes the buffer. A size of 0 means level-2 info could not
				// be obtained, which is reported as the printer not being found.
				NativeMethods.GetPrinter(hPrinter, 2, IntPtr.Zero, 0, out size);
				if (size == 0)
				{
					errorDetails = "The printer \"" + printerName + "\" could not be found.";
					return false;
				}
				buf = Marshal.AllocHGlobal((int)size);

				uint size2 = size;
				if (!NativeMethods.GetPrinter(hPrinter, 2, buf, size, out size2))
				{
					errorDetails = "The printer \"" + printerName + "\": " + Win32.SysErrorMessage(Marshal.GetLastWin32Error());
					return false;
				}
				NativeMethods.PRINTER_INFO_2 pinfo = (NativeMethods.PRINTER_INFO_2)Marshal.PtrToStructure(buf, typeof(NativeMethods.PRINTER_INFO_2));

				NativeMethods.DEVMODE curDm = (NativeMethods.DEVMODE)Marshal.PtrToStructure(pinfo.pDevMode, typeof(NativeMethods.DEVMODE));
				NativeMethods.DEVMODE newDm = (NativeMethods.DEVMODE)Marshal.PtrToStructure(hDevMode, typeof(NativeMethods.DEVMODE));
				// Comparing over the smaller of the two full lengths keeps the read within both
				// buffers. For example, 220 + 100 against 220 + 80 compares 300 bytes.
				int sizeBytes = Math.Min(curDm.dmSize + curDm.dmDriverExtra, newDm.dmSize + newDm.dmDriverExtra);
				if (Func.MemEquals(pinfo.pDevMode, hDevMode, sizeBytes)) // Short-circuit if nothing changed to avoid superfluous write.
					return true;

				// Only the DEVMODE pointer is replaced. All other level-2 fields are written back
				// unchanged. Level 2 with command 0 makes SetPrinter store the settings.
				pinfo.pDevMode = hDevMode;
				Marshal.StructureToPtr(pinfo, buf, false);

				bool ret = NativeMethods.SetPrinter(hPrinter, 2, buf, 0);
				if (!ret)
					errorDetails = "Failed to set default printer settings for \"" + printerName + "\": " + Win32.SysErrorMessage(Marshal.GetLastWin32Error());
				return ret;
			}
			catch { }
			finally
			{
				if (hPrinter != IntPtr.Zero)
					NativeMethods.ClosePrinter(hPrinter);
				if (buf != IntPtr.Zero)
					Marshal.FreeHGlobal(buf);
			}
			return false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static byte[] GetDevmode(string printerName)
		{
			try
			{
				return GetDevmode(new System.Drawing.Printing.PrinterSettings() { PrinterName = printerName });
			}
			catch { }
			return null;
		}

		/// <summary>
		/// Gets the current DevMode of a printer in raw binary form (without decoding it as structure).
		/// </summary>
		/// <param name="printerSettings">The printer device to get the DevMode for.</param>
		/// <returns>The DevMode in raw format (native byte order) or null if this fails.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static byte[] GetDevmode(System.Drawing.Printing.PrinterSettings printerSettings)
		{
			IntPtr hDevmode = IntPtr.Zero;
			IntPtr hDevmodeLocked = IntPtr.Zero;
			byte[] devmodeBytes = null;
			try
			{
				hDevmode = printerSettings.GetHdevmode(printerSettings.DefaultPageSettings);
				hDevmodeLocked = NativeMethods.GlobalLock(hDevmode);

				// Passing the DEVMODE as input with mode 0 still returns the full size including
				// driver extra, which is how many bytes are copied out.
				int size = NativeMethods.DocumentProperties(IntPtr.Zero, IntPtr.Zero, printerSettings.PrinterName, IntPtr.Zero, hDevmodeLocked, 0);
				if (size <= 0)
					return null;
				devmodeBytes = new byte[size];
				Marshal.Copy(hDevmodeLocked, devmodeBytes, 0, size);
			}
			catch { }
			finally
			{
				if (hDevmodeLocked != IntPtr.Zero)
					NativeMethods.GlobalUnlock(hDevmodeLocked);
				// GetHdevmode hands over a new global handle owned by the caller, so it is freed
				// here.
				if (hDevmode != IntPtr.Zero)
					NativeMethods.GlobalFree(hDevmode);
			}
			return devmodeBytes;
		}

		/// <summary>
		/// Compares two Win32 Devmodes (DEVMODE/DEVMODEW) for equality.
		/// </summary>
		/// <param name="dm1">Unmanaged unlocked Devmode handle (or null).</param>
		/// <param name="dm2">Unmanaged unlocked Devmode handle (or null).</param>
		/// <returns>True if they are equal (filled with same data) or if both are null.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool AreDevmodesEqual(IntPtr dm1, IntPtr dm2)
		{
			// Identical pointers, including both being zero, count as equal. A single zero does
			// not.
			if (dm1 == dm2) // Short-cut check filters out DevmodeRead(IntPtr.Zero,null) == DevmodeRead(IntPtr.Zero,null) == null
				return true;
			if (dm1 == IntPtr.Zero || dm2 == IntPtr.Zero)
				return false;

			try
			{
				// Offsets 68 and 70 are dmSize and dmDriverExtra in the wide DEVMODE. Their sum is
				// the full length of the structure.
				int nSize1 = Marshal.ReadInt16(dm1, 68 /* "dmSize", ch_DEVMODEW.dmSize.m_ofs, "2A" */)
						   + Marshal.ReadInt16(dm1, 70 /* "dmDriverExtra", ch_DEVMODEW.dmDriverExtra.m_ofs, "2A" */);
				int nSize2 = Marshal.ReadInt16(dm2, 68 /* "dmSize", ch_DEVMODEW.dmSize.m_ofs, "2A" */)
						   + Marshal.ReadInt16(dm2, 70 /* "dmDriverExtra", ch_DEVMODEW.dmDriverExtra.m_ofs, "2A" */);

				if (nSize1 != nSize2)
					return false;

				return Func.MemEquals(dm1, dm2, nSize1);
			}
			catch { }

			return false;
		}

		/// <summary>
		/// Compares the UMDF driver data of two Win32 Devmodes (DEVMODE/DEVMODEW) for equality (driver specific part).
		/// </summary>
		/// <param name="dm1">Unmanaged unlocked Devmode handle (or null).</param>
		/// <param name="dm2">Unmanaged unlocked Devmode handle (or null).</param>
		/// <returns>True if the driver extra data is equal (filled with same data) or if both devmodes are null.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool AreDevmodesDriverExtraEqual(IntPtr dm1, IntPtr dm2)
		{
			if (dm1 == dm2)
				return true;
			if (dm1 == IntPtr.Zero || dm2 == IntPtr.Zero)
				return false;

			try
			{
				int nSize1 = Marshal.ReadInt16(dm1, 68 /* "dmSize", ch_DEVMODEW.dmSize.m_ofs, "2A" */)
						   + Marshal.ReadInt16(dm1, 70 /* "dmDriverExtra", ch_DEVMODEW.dmDriverExtra.m_ofs, "2A" */);
				int nSize2 = Marshal.ReadInt16(dm2, 68 /* "dmSize", ch_DEVMODEW.dmSize.m_ofs, "2A" */)
						   + Marshal.ReadInt16(dm2, 70 /* "dmDriverExtra", ch_DEVMODEW.dmDriverExtra.m_ofs, "2A" */);

				if (nSize1 != nSize2)
					return false;

				// Only the driver-specific tail is compared. It starts at dmSize and runs for
				// dmDriverExtra bytes.
				int nSize1UMDF = Marshal.ReadInt16(dm1, 68 /* "dmSize", ch_DEVMODEW.dmSize.m_ofs, "2A" */);
				return Func.MemEquals(dm1, dm2, nSize1UMDF, nSize1 - nSize1UMDF);
			}
			catch { }

			return false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static NativeMethods.DEVMODE? GetDevmode(IntPtr hDevmode)
		{
			if (hDevmode == IntPtr.Zero)
				return null;

			IntPtr hDevmodeLocked = IntPtr.Zero;
			try
			{
				hDevmodeLocked = NativeMethods.GlobalLock(hDevmode);
				return (NativeMethods.DEVMODE)Marshal.PtrToStructure(hDevmodeLocked, typeof(NativeMethods.DEVMODE));
			}
			catch { }
			finally
			{
				if (hDevmodeLocked != IntPtr.Zero)
					NativeMethods.GlobalUnlock(hDevmodeLocked);
			}
			return null;
		}

		/// <summary>
		/// Prints raw data from a file directly to a printer.
		/// </summary>
		/// <param name="printerName">The printer where to print to.</param>
		/// <param name="docFilepath">The file containing the raw bytes to print.</param>
		/// <param name="copies">The number of copies.</param>
		/// <param name="errorDetails">Gets error details in case of an error.</param>
		/// <returns>True on success.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool PrintRawData(string printerName, string docFilepath, int copies, out string errorDetails)
		{
			errorDetails = "";
			IntPtr hPrinter = IntPtr.Zero;
			IntPtr pUnmanagedBytes = IntPtr.Zero;
			try
			{
				// The whole file is read into memory once and copied to one unmanaged buffer,
				// which is reused for every copy.
				byte[] bytes = LongFile.ReadAllBytes(docFilepath);
				pUnmanagedBytes = Marshal.AllocHGlobal(bytes.Length);
				Marshal.Copy(bytes, 0, pUnmanagedBytes, bytes.Length);

				hPrinter = OpenPrinter(printerName, out errorDetails);
				if (hPrinter == IntPtr.Zero)
					return false;

				var doc = new NativeMethods.DOC_INFO_1W
				{
					pDocName = LongPath.GetFileName(docFilepath),
					pOutputFile = null,
					pDatatype = PrinterGetDatatypeForDoc(hPrinter),
				};
				// Each copy is sent as its own spooler document. A copies value of 0 or less sends
				// nothing and still returns true.
				for (int i = 0; i < copies; ++i)
				{
					// The first failed copy stops the loop, so earlier copies may already have
					// been spooled.
					if (!PrintRawOnePage((UInt32)bytes.Length, hPrinter, pUnmanagedBytes, doc))
						return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				errorDetails += ex.ToString() + "\r\n";
			}
			finally
			{
				if (pUnmanagedBytes != IntPtr.Zero)
					Marshal.FreeHGlobal(pUnmanagedBytes);
				if (hPrinter != IntPtr.Zero)
					NativeMethods.ClosePrinter(hPrinter);
			}
			return false;
		}

		/// <summary>
		/// Print byte array to printer.
		/// </summary>
		/// <param name="pByteLength">The length of the array.</param>
		/// <param name="hPrinter">The printer.</param>
		/// <param name="pBytes">The data.</param>
		/// <param name="doc">Meta data for doc.</param>
		/// <returns>Success indicator.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool PrintRawOnePage(UInt32 pByteLength, IntPtr hPrinter, IntPtr pBytes, NativeMethods.DOC_INFO_1W doc)
		{
			// Every started page and document is ended again on each failure path, so the handle
			// is left without an open job.
			if (NativeMethods.StartDocPrinter(hPrinter, 1, doc) == 0) // Errors are treated as "showstoppers" because it indicates driver issues.
				return false;

			if (!NativeMethods.StartPagePrinter(hPrinter))
			{
				NativeMethods.EndDocPrinter(hPrinter);
				return false;
			}

			UInt32 written;
			if (!NativeMethods.WritePrinter(hPrinter, pBytes, pByteLength, out written))
			{
				NativeMethods.EndPagePrinter(hPrinter);
				NativeMethods.EndDocPrinter(hPrinter);
				return false;
			}

			if (!NativeMethods.EndPagePrinter(hPrinter))
			{
				NativeMethods.EndDocPrinter(hPrinter);
				return false;
			}
			if (!NativeMethods.EndDocPrinter(hPrinter))
				return false;
			// A WritePrinter call that succeeds but writes fewer bytes than requested still counts
			// as a failure.
			return written == pByteLength;
		}

		/// <summary>
		/// Gets a datatype to use with a driver when sending data directly to it.
		/// </summary>
		/// <param name="hPrinter">The printer in question.</param>
		/// <returns>The datatype to use.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string PrinterGetDatatypeForDoc(IntPtr hPrinter)
		{
			// "18.2 Determining the Ability of the Driver to Print PostScript or PDF"
			// http://download.microsoft.com/download/e/1/e/e1e73a68-0335-431c-bce1-570618b0e911/WinSpool.pdf
			// • The driver supports PostScript if it installed 'PSCRIPT', 'PSCRIPT1' or 'PSCRIPT5' as datatype.
			// • It supports PDF if it installed 'XPS_PASS' or 'XPS2GDI' datatypes.

			IntPtr hInfo = IntPtr.Zero;
			try
			{
				UInt32 needed;
				// The first call only fills needed. If it fails and needed stays 0, the second
				// call fails too and the fallback applies.
				NativeMethods.GetPrinterDriver(hPrinter, "", 8, IntPtr.Zero, 0, out needed);
				hInfo = Marshal.AllocHGlobal((int)needed);

				if (NativeMethods.GetPrinterDriver(hPrinter, "", 8, hInfo, needed, out needed))
				{
					NativeMethods.DRIVER_INFO_8 drvInfo8 = (NativeMethods.DRIVER_INFO_8)Marshal.PtrToStructure(hInfo, typeof(NativeMethods.DRIVER_INFO_8));
					// Bit 2 in DriverInfo8.dwPrinterDriverAttributes is set if the driver supports the driver datatype
					// XPS_PASS (RAW), and is otherwise not set. If the driver does not support XPS_PASS, use XPS2GDI instead
					// to spool the print job as a printer-ready GDI format.
					return ((drvInfo8.dwPrinterDriverAttributes & 0x00000002) != 0 ? "XPS_PASS" : "RAW");
				}
			}
			catch { }
			finally
			{
				if (hInfo != IntPtr.Zero)
					Marshal.FreeHGlobal(hInfo);
			}
			// Any failure to read the driver info falls back to XPS_PASS.
			return "XPS_PASS";
		}
	}
}
