/*
 * Works out which Windows release the process runs on, once per process, and exposes the result
 * through static properties. The static constructor sets the version to Unknown and a default
 * name, then uses a throwaway instance to run DetectVersion. DetectVersion reads
 * Environment.OSVersion, fills Major, Minor and Build, and passes classification to the 9x or NT
 * routine by platform. It then maps the resulting enum value to a display name. The server and
 * workstation checks ask a native call each time instead of reading the stored fields.
 */
using System;
using System.Runtime.CompilerServices;
using qd23nVa2ECv42aGH5RM;
using VEwPd4aV1D6Mq6t4sPW;

namespace Utils
{
	public class OSVersionInfo
	{
		/// <summary>
		/// Numeric values do not follow release order (Win8 is 17, after Win2012_R2 at 16), so
		/// compare members for equality, not by range. Unknown (-1) stays in place when no
		/// detection branch matches.
		/// </summary>
		public enum WinVersion
		{
			Win95 = 0,
			Win95_OSR1 = 1,
			Win95_OSR2 = 2,
			Win98 = 3,
			Win98_SE = 4,
			WinME = 5,
			WinNT351 = 6,
			WinNT4 = 7,
			Win2000 = 8,
			WinXP = 9,
			Win2003 = 10,
			WinVista = 11,
			Win7 = 12,
			Win2008 = 13,
			Win2008_R2 = 14,
			Win2012 = 15,
			Win2012_R2 = 16,
			Win8 = 17,
			Win81 = 18,
			Win10 = 19,
			Win2016 = 20,
			Unknown = -1
		}

		private static WinVersion _versionNumber;

		private static string _name;

		private static int _minor;

		private static int _major;

		private static int _build;

		public static WinVersion VersionNumber
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return _versionNumber;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				_versionNumber = value;
			}
		}

		public static string Name
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return _name;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				_name = value;
			}
		}

		public static string FullName
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				// Nine parts are joined: Name, Major, Minor and Build, with fixed text pieces
				// around and between them. Major, Minor and Build are boxed ints, so string.Concat
				// formats them with ToString.
				object[] obj = new object[9] { WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80076), Name, WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80100), Major, WxUMarak6ii3JK1icmJ.jF2CPSJuwa(33016), Minor, WxUMarak6ii3JK1icmJ.jF2CPSJuwa(33016), Build, WxUMarak6ii3JK1icmJ.jF2CPSJuwa(70004) };
				return string.Concat(obj);
			}
		}

		public static int Minor
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return _minor;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				_minor = value;
			}
		}

		public static int Major
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return _major;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				_major = value;
			}
		}

		public static int Build
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return _build;
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				_build = value;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static OSVersionInfo()
		{
			WxUMarak6ii3JK1icmJ.t4UCW99Wo8();
			CfOKQnaAwTtEhKuMrwI.YHd3QHuzk2ZJG();
			// Unknown is set before detection so that any unrecognized platform or version keeps
			// it. DetectVersion's name switch has no Unknown case, so in that situation Name keeps
			// the default assigned on the next line.
			_versionNumber = WinVersion.Unknown;
			_name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80124);
			if (VersionNumber == WinVersion.Unknown)
			{
				// DetectVersion is an instance method, but it writes only static state, so a fresh
				// instance is enough to fill the shared fields.
				new OSVersionInfo().DetectVersion();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void DetectVersion()
		{
			OperatingSystem oSVersion = Environment.OSVersion;
			Major = oSVersion.Version.Major;
			Minor = oSVersion.Version.Minor;
			// Build is taken only here. DetectNtVersion may replace Major and Minor with the real
			// values but never Build, so Build always reflects the reported version.
			Build = oSVersion.Version.Build;
			// Platforms other than Win32Windows and Win32NT get no classification, so
			// VersionNumber stays Unknown.
			switch (oSVersion.Platform)
			{
			case PlatformID.Win32Windows:
				DetectWin9xVersion(oSVersion);
				break;
			case PlatformID.Win32NT:
				DetectNtVersion(oSVersion);
				break;
			}
			switch (VersionNumber)
			{
			case WinVersion.Win95:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80142);
				break;
			case WinVersion.Win95_OSR1:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80156);
				break;
			case WinVersion.Win95_OSR2:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80180);
				break;
			case WinVersion.Win98:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80204);
				break;
			case WinVersion.Win98_SE:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80218);
				break;
			case WinVersion.WinME:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80238);
				break;
			case WinVersion.WinNT351:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80252);
				break;
			case WinVersion.WinNT4:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80272);
				break;
			case WinVersion.Win2000:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80288);
				break;
			case WinVersion.WinXP:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80306);
				break;
			case WinVersion.Win2003:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80320);
				break;
			case WinVersion.WinVista:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80338);
				break;
			case WinVersion.Win7:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80358);
				break;
			case WinVersion.Win2008:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80370);
				break;
			case WinVersion.Win2008_R2:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80388);
				break;
			case WinVersion.Win2012:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80412);
				break;
			case WinVersion.Win2012_R2:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80430);
				break;
			case WinVersion.Win8:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80454);
				break;
			case WinVersion.Win81:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80466);
				break;
			case WinVersion.Win10:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80482);
				break;
			case WinVersion.Win2016:
				Name = WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80496);
				break;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void DetectWin9xVersion(OperatingSystem os)
		{
			// Minor 0 gives Win95 and 90 gives WinME. Minor 10 goes on to the revision check
			// below. Any other minor returns with VersionNumber unchanged.
			int minor = os.Version.Minor;
			if (minor == 0)
			{
				VersionNumber = WinVersion.Win95;
				return;
			}
			if (minor != 10)
			{
				if (minor == 90)
				{
					VersionNumber = WinVersion.WinME;
				}
				return;
			}
			minor = os.Version.Revision;
			// The revision is compared as text against a fixed string. A match gives Win98_SE, and
			// any other revision gives Win98.
			if (minor.ToString() == WxUMarak6ii3JK1icmJ.jF2CPSJuwa(80514))
			{
				VersionNumber = WinVersion.Win98_SE;
			}
			else
			{
				VersionNumber = WinVersion.Win98;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void DetectNtVersion(OperatingSystem os)
		{
			Major = os.Version.Major;
			Minor = os.Version.Minor;
			// A product type of 0 means the real-version call was not made or failed. With 0, the
			// 6.0 to 6.2 cases fall to the server values, and 6.3 and 6.4 stay unmatched.
			int osProductType = 0;
			int majorVersion;
			int minorVersion;
			// Environment.OSVersion can report 6.2 on later releases, so for any 6.x the real
			// numbers and product type are asked for. If that call fails, the reported numbers stay and
			// osProductType stays 0.
			if (Major == 6 && Win32.GetRealOsVersion(out majorVersion, out minorVersion, out osProductType))
			{
				Major = majorVersion;
				Minor = minorVersion;
			}
			// Example: a real version of 10.0 gives Win10 whatever the product type. A real
			// version of 6.1 gives Win7 with product type 1, otherwise Win2008_R2. Major 5 with a
			// minor above 2 leaves Unknown.
			switch (Major)
			{
			case 3:
				VersionNumber = WinVersion.WinNT351;
				break;
			case 4:
				VersionNumber = WinVersion.WinNT4;
				break;
			case 5:
				switch (Minor)
				{
				case 0:
					VersionNumber = WinVersion.Win2000;
					break;
				case 1:
					VersionNumber = WinVersion.WinXP;
					break;
				case 2:
					VersionNumber = WinVersion.Win2003;
					break;
				}
				break;
			case 6:
				switch (Minor)
				{
				case 0:
					if (osProductType == 1)
					{
						VersionNumber = WinVersion.WinVista;
					}
					else
					{
						VersionNumber = WinVersion.Win2008;
					}
					break;
				case 1:
					if (osProductType == 1)
					{
						VersionNumber = WinVersion.Win7;
					}
					else
					{
						VersionNumber = WinVersion.Win2008_R2;
					}
					break;
				case 2:
					if (osProductType == 1)
					{
						VersionNumber = WinVersion.Win8;
					}
					else
					{
						VersionNumber = WinVersion.Win2012;
					}
					break;
				case 3:
					if (osProductType == 1)
					{
						VersionNumber = WinVersion.Win81;
					}
					else if (osProductType == 3)
					{
						VersionNumber = WinVersion.Win2012_R2;
					}
					break;
				case 4:
					if (osProductType == 1)
					{
						VersionNumber = WinVersion.Win10;
					}
					break;
				}
				break;
			case 10:
				VersionNumber = WinVersion.Win10;
				break;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsWindowsServer()
		{
			// The native query uses a fixed flag and ignores the values stored during detection,
			// so the result can differ from what VersionNumber suggests.
			return NativeMethods.IsOS(29);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsWindowsWorkstation()
		{
			// Workstation is defined only as "not server", so any false result from the native
			// check, for whatever cause, reads as a workstation.
			return !IsWindowsServer();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public OSVersionInfo()
		{
			// Constructing an instance runs the same two setup calls as the static constructor but
			// never repeats detection. Detection runs only from the static constructor.
			WxUMarak6ii3JK1icmJ.t4UCW99Wo8();
			CfOKQnaAwTtEhKuMrwI.YHd3QHuzk2ZJG();
		}
	}
}
