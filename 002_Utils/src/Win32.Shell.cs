using System;
using System.Runtime.InteropServices;

namespace Utils
{
	// The part of Win32.VistaFolderBrowser that Win32.cs leaves out: the shell
	// file dialog coclass and the flag sets its COM interfaces take.
	public static partial class Win32
	{
		public partial class VistaFolderBrowser
		{
			[ComImport]
			[Guid("DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7")]
			private class FileOpenDialog
			{
			}

			[Flags]
			private enum FOS : uint
			{
				FOS_PICKFOLDERS = 0x00000020,
			}

			private enum CDCONTROLSTATEF : uint
			{
				CDCS_INACTIVE = 0,
				CDCS_ENABLED = 1,
				CDCS_VISIBLE = 2,
			}

			private enum SIGDN : uint
			{
				SIGDN_DESKTOPABSOLUTEPARSING = 0x80028000,
			}
		}
	}
}
