/*
 * Detects applications listed in a fixed static table and reports, for each one, its executable
 * path, file version, display name and a usability status. GetAppInfo builds a dictionary over
 * that table on first use and calls Fill on the requested entry. Fill finds the executable through
 * a COM ProgID when the entry has one, and through registry keys or fixed folder paths otherwise.
 * It then reads the file version to set version, servicePack, fullname and status. The entries are
 * static, so each one is filled once and the results are shared by every AppsInfo instance.
 * CollectCADFontFolders uses GetAppInfo to gather font directories of the usable CAD entries.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;
using static Utils.Win32;

namespace Utils
{
	public class AppsInfo
	{
		/// <summary>
		/// One detectable application: the constructor sets its identity from the static table, and
		/// Fill adds everything found on the machine.
		/// </summary>
		public class AppItemInfo
		{
			public AppId type;
			public string name;
			public string fullname;
			public string exePath;
			/// <summary>
			/// Semicolon-separated file extensions without dots, e.g. "doc;docx;rtf;wpc".
			/// </summary>
			public string exts;
			/// <summary>
			/// Assigned only inside Fill; an early return there leaves it at the enum's default
			/// value or at whatever was set before the return.
			/// </summary>
			public AppStatus status;
			/// <summary>
			/// Stays 0.0 when Fill returns before reading the file version.
			/// </summary>
			public Version version = new Version();
			/// <summary>
			/// Set only for the types IsMsOffice accepts.
			/// </summary>
			public int servicePack;
			/// <summary>
			/// Starts true, and only the EDrawings branch of Fill changes it.
			/// </summary>
			public bool x64 = true;

			string exeName;
			string progId;
			/// <summary>
			/// Set at the start of Fill, so a failed lookup is not retried on later GetAppInfo
			/// calls.
			/// </summary>
			bool filled;

			internal AppItemInfo(AppId type, string name, string exeName, string progId, string exts)
			{
				this.type = type;
				this.name = name;
				this.exeName = exeName;
				this.progId = progId;
				this.exts = exts;
				// fullname starts equal to name, and Fill appends a version suffix to it for some
				// types.
				fullname = name;
				exePath = "";
			}

			/// <summary>
			/// Scans the Uninstall subkeys of HKLM in the given registry view for a name containing
			/// the search text. Through the ref arguments it returns the parsed DisplayVersion and
			/// a path to the console executable under the bin folder beside the uninstaller. The
			/// result is true only if that file exists. Both exceptions are swallowed and give
			/// false.
			/// </summary>
			bool FindGhostScript(ref string path, ref decimal dvers, RegistryView rview)
			{
				try
				{
					RegistryKey baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, rview);
					RegistryKey key = baseKey.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall");
					if (key != null)
					{
						foreach (string name in key.GetSubKeyNames())
						{
							if (name.Contains("GPL Ghostscript") == true)
								try
							{
									key = key.OpenSubKey(name);
									if (key != null)
									{
									    string sdvers;
									    if ((sdvers = key.GetValue("DisplayVersion") as string) != null)
									       Decimal.TryParse(sdvers, NumberStyles.Any, CultureInfo.InvariantCulture, out dvers);

										path = key.GetValue("UninstallString") as string;
										// A missing UninstallString makes path null, so Trim
										// throws and the inner catch swallows it.
										path = path.Trim(new char[] {'"'});
										int index = path.LastIndexOf("\\");
										if (index != -1)
										{
											path = path.Substring(0, index) + (rview == RegistryView.Registry64 ? "\\bin\\gswin64c.exe" : "\\bin\\gswin32c.exe");
											return File.Exists(path);
										}
										else
											return false;
									}
								}
								catch (Exception)
								{
								}
						}
					}
				}
				catch (Exception)
				{
				}
				return false;
			}

			/// <summary>
			/// Reads the default value of an App Paths subkey for the given executable name. It
			/// returns "" when the value is not a string or the read throws, so callers can test
			/// the result with IsNullOrEmpty.
			/// </summary>
			string TryGetFromAppPaths(string exename)
			{
				string path;
			    try {
			        if ((path = Win32.RegGetValue(RegistryHive.LocalMachine, "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\App Paths\\" + exename, "", "", RegistryView.Default) as string) != null)
			            return path;
			    } catch {}
				return "";
			}

			/// <summary>
			/// Locates the executable, and then derives the version and status from its file
			/// version resource. The locator is chosen by entry: a COM ProgID when progId is
			/// non-empty, otherwise a registry key or fixed path for each type. The version is held
			/// as a decimal, major plus the minor digits as a fraction, and the Office and per-type
			/// rules below compare and format it.
			/// </summary>
			internal void Fill()
			{
				if (filled)
					return;
				filled = true;
				// Decimal(10, 0, 0, false, 1) is 10 scaled by one decimal place, so vers starts at
				// 1.0. It keeps that value when the file version reports 0.0, unless the
				// GhostScript lookup replaced it.
				Decimal vers = new Decimal (10, 0, 0, false, 1);
				if (!string.IsNullOrEmpty(progId))
				{
					Win32.OLEAutomationHelper obj = new OLEAutomationHelper(progId, null);
					if (obj.GetApplicationPath())
					{
						exePath = obj.applicationPath;
					}
					if (string.IsNullOrEmpty(exePath))
						
						if (AppsInfo.IsMsOffice(type))
						{
							switch (type)
							{
								case AppId.Word:
									exePath = TryGetFromAppPaths("Winword.exe");
									break;
								case AppId.Excel:
									exePath = TryGetFromAppPaths("Excel.exe");
									break;
								case AppId.PowerPoint:
									exePath = TryGetFromAppPaths("Powerpnt.exe");
									break;
								case AppId.Outlook:
									exePath = TryGetFromAppPaths("Outlook.exe");
									break;
								case AppId.Publisher:
									exePath = TryGetFromAppPaths("MSPub.exe");
									break;
								case AppId.Visio:
									exePath = TryGetFromAppPaths("Visio.exe");
									if (string.IsNullOrEmpty(exePath))
										exePath = TryGetFromAppPaths("Visio32.exe");
									break;
							}
						}
						else if (type == AppId.OpenOffice)
						{
							exePath = TryGetFromAppPaths("soffice.exe");
						}

					if (type == AppId.OpenOffice)
					{
						// Cuts any arguments after the executable name: 11 is the length of
						// "soffice.exe", so "C:\o\soffice.exe -nologo" becomes "C:\o\soffice.exe".
						int index = exePath.IndexOf("soffice.exe");
						if (index != -1)
							exePath = exePath.Substring(0, index + 11);
					}
					else if (type == AppId.AutoCad)
					{
						// The display name comes from the file name the COM lookup found.
						exeName = Path.GetFileName(exePath).ToLowerInvariant();
						if (exeName == "acad.exe" || exeName == "aclauncher.exe")
							name = "AutoCAD";
						else
							if (exeName == "aclt.exe" || exeName == "acadlt.exe")
							{
								name = "AutoCAD LT";
								status = AppStatus.WrongVersion;
								// Returns before the version is read, so WrongVersion holds and
								// version stays 0.0.
								return;
							}
							else
								name = "AutoCAD " + exeName;
					}
					else if (type == AppId.EDrawings)
					{
						string name32 = "eDrawings x32";
						string name64 = "eDrawings x64";
						x64 = true;
						Guid guid = new Guid();
						if (obj.GetClsid(ref guid))
						{
							Guid viewer32Guid = new Guid(0x38ea7638, 0x39d0, 0x44f8, 0xaa, 0x3d, 0xe6, 0x45, 0x5, 0xb2, 0xe6, 0xe0);
							// A CLSID equal to the fixed GUID selects the 32-bit label. Any other
							// CLSID, or a failed CLSID lookup, keeps the 64-bit one.
							x64 = (guid.CompareTo(viewer32Guid) != 0);
						}
						fullname = (x64 ? name64 : name32);
					}
				}
				else if (type == AppId.AcrobatReader)
				{
					// Registry.ClassesRoot converts to its full hive name, giving the full key
					// path that Registry.GetValue expects. A missing key yields null, which ends
					// Fill.
					exePath = Registry.GetValue(Registry.ClassesRoot + "\\Applications\\AcroRD32.exe\\shell\\Read\\command", "", "") as string;
					if (string.IsNullOrEmpty(exePath))
						return;

					// Некоторые доброволцы для того чтобы сделать ридер по умолчанию меняют в этой ветке путь запуска, добавляя перед или добавляя после имени исполняемого файла имя документа, что в результате может привезти к ошибке.
					if (exePath[0] == '"')
						exePath = exePath.Remove(0, 1);
					// After the leading quote is removed, everything from the next quote on is
					// dropped, so "\"C:\a\x.exe\" \"%1\"" becomes "C:\a\x.exe".
					int ind = exePath.IndexOf('"');
					if (ind != -1)
						exePath = exePath.Substring(0, ind);
				}
				else if (type == AppId.GhostScript)
				{
					// The 64-bit view is tried first. A failed attempt may already have changed
					// exePath and vers through the ref arguments before the 32-bit view is tried.
					if (!FindGhostScript(ref exePath, ref vers, RegistryView.Registry64) && !FindGhostScript(ref exePath, ref vers, RegistryView.Registry32))
					{
						status = AppStatus.NotInstalled;
						return;
					}
				}
				else if (type == AppId.GhostPCL)
				{
					// The path is fixed, next to the running assembly. Its existence is checked
					// only at the common file test below.
					exePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\thirdparty\\pcl\\gpcl6win32.exe";
				}
				else if (type == AppId.WordPad)
				{
					exePath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\Windows NT\\Accessories\\wordpad.exe";
				}
				else if (type == AppId.Notepad)
				{
					exePath = Registry.GetValue(Registry.ClassesRoot + "\\Applications\\notepad.exe\\shell\\open\\command", "", "") as string;
					if (string.IsNullOrEmpty(exePath))
						return;
					StringBuilder sb = new StringBuilder(1024);
					// Expands environment variables into a buffer of 1024 characters.
					NativeMethods.ExpandEnvironmentStrings(exePath, sb, sb.Capacity);
					exePath = sb.ToString();
					// Each pass cuts the string at its last '%', so leftover placeholders are
					// removed. Example: "C:\W\notepad.exe %1" becomes "C:\W\notepad.exe " before
					// the trim.
					while (true)
					{
						int ind1 = exePath.LastIndexOf('%');
						if (ind1 == -1)
							break;
						exePath = exePath.Substring(0, ind1);
					}
					exePath = exePath.Trim();
				}
				else if (type == AppId.Chrome)
				{
					exePath = Registry.GetValue(Registry.LocalMachine + "\\Software\\Microsoft\\Windows\\CurrentVersion\\App Paths\\chrome.exe", "", "") as string;
					if (string.IsNullOrEmpty(exePath))
						return;
				}
		
				// All branches meet here: without an existing file, status keeps its earlier value
				// and version stays 0.0.
				if (string.IsNullOrEmpty(exePath) || !Func.FileExists(exePath))
					return;
		
				FileVersionInfo vinfo;
				try
				{
					vinfo = FileVersionInfo.GetVersionInfo(exePath);
					if (vinfo.FileMajorPart != 0 || vinfo.FileMinorPart != 0)
					{
						// The divisor is 10 raised to the number of digits in the minor part, so
						// the minor part becomes a fraction. Example: 17.2 gives 17 + 2/10 = 17.2,
						// and 12.25 gives 12 + 25/100 = 12.25.
						decimal exp = (decimal)Math.Pow(10d, (string.Format("{0}", vinfo.FileMinorPart).Length));
						vers = (decimal)vinfo.FileMajorPart + (decimal)vinfo.FileMinorPart / exp;
						version = new Version(vinfo.FileMajorPart, vinfo.FileMinorPart);						
					}
					else
					{
						// A zero file version falls back to vers. Example: 9.54 gives Version(9,
						// 5), because only the first decimal digit is kept.
						version = new Version((int)vers, (int)((vers - (int)vers) * 10));
					}
				}
				catch
				{
					return;
				}
				// Reached only after the version was read. The rules below may lower this status
				// to WrongVersion.
				status = AppStatus.CanUsed;
				if (IsMsOffice(type))
				{
					if ((int)vers == 12)
					{
						// Characters 5-6 of the product version decide the service pack. Example:
						// "12.0.4518.1014" gives 45, below 64, so 0; "12.0.6425.1000" gives 64, so
						// 2. Strings of 12 characters or fewer leave servicePack unchanged.
						if (vinfo.ProductVersion.Length > 12)
						{
							int npver;
							if (int.TryParse(vinfo.ProductVersion.Substring(5, 2), out npver) && npver < 64)
								servicePack = 0;
							else
								servicePack = 2;
						}
					}
					else if (vers < 12.0M)
					{
						servicePack = 0;
					}
					else
					{
						servicePack = 2;
					}
					
					// This also covers a major version of 12 whose service-pack check left
					// servicePack at 0.
					if (vers < 12.0M || servicePack == 0)
					{
						status = AppStatus.WrongVersion;
					}
						
					// Majors without a case here, such as 13, get no year suffix.
					switch ((int)vers)
					{
						case 8:
							fullname = fullname + " 97";
							break;
						case 9:
							fullname = fullname + " 2000";
							break;
						case 10:
							fullname = fullname + " 2002";
							break;
						case 11:
							fullname = fullname + " 2003";
							break;
						case 12:
							fullname = fullname + " 2007";
							break;
						case 14:
							fullname = fullname + " 2010";
							break;
						case 15:
							fullname = fullname + " 2013";
							break;
						case 16:
							fullname = fullname + " 2016";
							break;
					}
				}
				else
					switch (type)
					{
						case AppId.AutodeskInventor:
						case AppId.AutodeskInventorView:
							break;
						case AppId.OneNote:
						case AppId.MsProject:
						case AppId.CorelDRAW:
						case AppId.DesignReview:
						case AppId.OpenOffice:
						case AppId.GhostScript:
						case AppId.SolidWorks:
							// "N1" with the invariant culture keeps one decimal place, e.g. vers
							// 4.25 gives "Open Office 4.3". This builds on name, so any suffix
							// added earlier to fullname is replaced.
							fullname = name + " " + vers.ToString("N1", CultureInfo.InvariantCulture);
							break;
						case AppId.EDrawings:
							// Majors 27 and 28 map to fixed years. Any other major is added to
							// 2000, e.g. 26 gives "eDrawings 2026".
							switch ((int)vers)
							{
								case 27:
									fullname = string.Format("{0} {1}", name, (2019).ToString());
									break;
								case 28:
									fullname = string.Format("{0} {1}", name, (2020).ToString());
									break;
								default:
									fullname = string.Format("{0} {1}", name, (2000 + (int)vers).ToString());
									break;
							}
							break;
						case AppId.NuancePDF:
							if (vers < 1.2M)
							{
								status = AppStatus.WrongVersion;
							}
							break;
						case AppId.AcrobatReader:
						case AppId.Acrobat:
							if (vers < 5.0M)
							{
								status = AppStatus.WrongVersion;
							}
							fullname = name + " " + vers.ToString("N1", CultureInfo.InvariantCulture);
							break;
						case AppId.AutoCad:
						case AppId.Autodesk_TrueView:
							if (vers < 15.0M)
							{
								status = AppStatus.WrongVersion;
							}
							
							// Pairs of major and first minor digit, matched in array order; the
							// first match wins.
							ACadVrs[] versionsNames = new ACadVrs[]
							{
								new ACadVrs(15,0,"2000"),
								new ACadVrs(15,1,"2000i"),
								new ACadVrs(15,6,"2002"),
								new ACadVrs(16,0,"2004"),
								new ACadVrs(16,1,"2005"),
								new ACadVrs(16,2,"2006"),
								new ACadVrs(17,0,"2007"),
								new ACadVrs(17,1,"2008"),
								new ACadVrs(17,2,"2009"),
								new ACadVrs(18,0,"2010"),
								new ACadVrs(18,1,"2011"),
								new ACadVrs(18,2,"2012"),
								new ACadVrs(19,0,"2013"),
								new ACadVrs(19,1,"2014"),
								new ACadVrs(25,1,"2014"),
								new ACadVrs(20,0,"2015"),
								new ACadVrs(20,1,"2016"),
								new ACadVrs(28,0,"2018"),
							};
							int maj = (int)vers;
							// Only the first decimal digit counts: vers 17.25 gives min 2.
							int min = (int)((vers - (int)vers) * 10);
							string ver = "";
							for (int i = 0; i < versionsNames.Length; i++)
							{
								if (maj == versionsNames[i].major && min == versionsNames[i].minor)
								{
									ver = " ";
									ver += versionsNames[i].name;
									break;
								}
							}
							if (string.IsNullOrEmpty(ver))
							{
								// No match formats from name, e.g. vers 21.0 gives "AutoCAD 21.0
								// Unknown version". A match appends the year to fullname instead.
								fullname = string.Format("{0} {1}.{2} Unknown version", name, maj, min);
							}
							else
								fullname = fullname + ver;
							break;
						case AppId.SnapShotViewer:
						case AppId.MathCAD:
						case AppId.MathCADPrime:
						case AppId.SolidEdge:
							break;
						case AppId.Chrome:
						default: break;
					}
			}

			/// <summary>
			/// Maps a major version and its first minor digit to the name appended to fullname.
			/// </summary>
			class ACadVrs
			{
				public byte major;
				public byte minor;
				public string name;
				public ACadVrs(byte major, byte minor, string name)
				{
					this.major = major;
					this.minor = minor;
					this.name = name;
				}
			}
		}

		/// <summary>
		/// Built on the first GetAppInfo call; it holds the same objects as the static table.
		/// </summary>
		Dictionary<AppId, AppItemInfo> appList;

		/// <summary>
		/// Columns: type, display name, executable name, COM ProgID, extensions. An empty ProgID
		/// sends Fill down the registry and fixed-path branches.
		/// </summary>
		static AppItemInfo[] appItemsInfoList =
			{
				new AppItemInfo (AppId.Word, 		"Microsoft Word",		"winword.exe",	"Word.Application",		"doc;docx;rtf;wpc"),
				new AppItemInfo (AppId.Excel, 		"Microsoft Excel",		"excel.exe", 	"Excel.Application",	"xls;xlsx;csv"),
				new AppItemInfo (AppId.PowerPoint, 	"Microsoft Power Point","powerpnt.exe",	"PowerPoint.Application",	"ppt;pptx"),
				new AppItemInfo (AppId.Outlook, 	"Microsoft Outlook",	"outlook.exe",	"Outlook.Application",	"msg"),
				new AppItemInfo (AppId.Publisher,	"Microsoft Publisher",	"mspub.exe",	"Publisher.Application","pub"),
				new AppItemInfo (AppId.Visio, 		"Microsoft Visio",		"visio.exe",	"Visio.Application",	"vsd;vsdx"),
				new AppItemInfo (AppId.OneNote, 	"OneNote",				"",				"OneNote.Application",	"one"),
		        new AppItemInfo (AppId.MsProject, 	"MsProject",			"",			    "MSProject.Application","mpp"),
				new AppItemInfo (AppId.WordPad,		"WordPad",				"wordpad.exe",	"",						"txt;rtf"),
				new AppItemInfo (AppId.Notepad, 	"Notepad",				"notepad.exe",	"",						"txt"),
				new AppItemInfo (AppId.AcrobatReader,"Adobe Acrobat Reader","",				"",						"pdf"),
				new AppItemInfo (AppId.Acrobat, 	"Adobe Acrobat",		"",				"AcroExch.App", 		"pdf"),
				new AppItemInfo (AppId.AutoCad, 	"Autodesk AutoCAD", 	"",				"AutoCAD.Application", 	"dwg;dxf"),
				new AppItemInfo (AppId.Autodesk_TrueView, "Autodesk TrueView", "",			"AutoCAD.Application.22", 	"dwg;dxf"),
				new AppItemInfo (AppId.AutodeskInventor, "Autodesk Inventor", "",			"Inventor.Application", "idw;ipt;iam;ipn"),
				new AppItemInfo (AppId.AutodeskInventorView, "Autodesk Inventor View", "",	"Rubicon.AppCtrl",		"idw"),
				new AppItemInfo (AppId.DesignReview,"Autodesk Design Review",	"",			"DesignReview.ViewsCtrl","dwf;dwfx"),
				new AppItemInfo (AppId.CorelDRAW,  	"CorelDRAW", 			"corel", 		"CorelDRAW.Application","cdr"),
				new AppItemInfo (AppId.OpenOffice,  "Open Office",			"soffice.exe", 	"com.sun.star.ServiceManager", "odt;ods;odp;odg;odf"),
				new AppItemInfo (AppId.GhostScript, "GhostScript", 			"psdirect.dll", "", "ps;eps"),
				new AppItemInfo (AppId.NuancePDF,	"NuancePDF",			"",				"NuancePDF.App",		"pdf"),
				new AppItemInfo (AppId.EDrawings,	"eDrawings",			"",				"EModelView.EModelViewControl",		"dwg;dxf"),
				new AppItemInfo (AppId.SolidWorks,	"SolidWorks",			"SLDWORKS.exe",	"SldWorks.Application",		"eprt;eprtx;easm;easmx;edrw;edrwx;sldprt;sldasm;slddrw;prtdot;asmdot;drwdot;3dxml;stl;cals;prt;xpr;asm;xas"),
				new AppItemInfo (AppId.SolidEdge, 	"SolidEdge",			"",				"SolidEdge.Application", 	"dft"),
				new AppItemInfo (AppId.Chrome,		"Chrome",				"",				"", 		"htm;html"),
				new AppItemInfo (AppId.GhostPCL,	"GhostPCL",				"gpcl6win32.exe","", 		"pcl;plt"),
				new AppItemInfo (AppId.MathCADPrime, "MathCAD Prime",			"",				"MathcadPrime.Application",	"mcdx;mctx"),
			};

		/// <summary>
		/// Returns the filled entry for app, or null when the table has no entry for it.
		/// Dictionary.Add throws on a repeated type, so each AppId may appear only once in the
		/// table.
		/// </summary>
		public AppItemInfo GetAppInfo(AppId app)
		{
			if (appList == null)
			{
				appList = new Dictionary<AppId, AppItemInfo>();
				foreach (AppItemInfo info in appItemsInfoList)
				{
					appList.Add(info.type, info);
				}
			}
			
			if (!appList.ContainsKey(app))
				return null;
			
			AppItemInfo info2 = appList[app];
			info2.Fill();
			return info2;
		}

		/// <summary>
		/// Exactly six types count as Office here. They alone get the App Paths fallback, the
		/// service-pack rule and the year suffixes in Fill.
		/// </summary>
		public static bool IsMsOffice(AppId AppId)
		{
			return AppId == AppId.Word || AppId == AppId.Excel || AppId == AppId.PowerPoint || AppId == AppId.Outlook || AppId == AppId.Publisher || AppId == AppId.Visio;
		}

		/// <summary>
		/// Gathers the Fonts folder beside each usable AutoCad or TrueView executable, and a fonts
		/// folder under the common program files for usable EDrawings. Any exception, such as a
		/// folder that cannot be listed, discards the partial list and returns null.
		/// </summary>
		public List<string> CollectCADFontFolders()
		{
			// for AutoCAD, TrueView and eDrawings font folders
			try
			{
				List<string> ret = new List<string>();
				
				AppItemInfo acad = GetAppInfo(AppId.AutoCad);
				if (acad != null && acad.status == AppStatus.CanUsed)
				{
					string fonts_path = Path.GetDirectoryName(acad.exePath) + "\\Fonts";
					if (Directory.Exists(fonts_path))
						ret.Add(fonts_path);
				}
				
				AppItemInfo TrueView = GetAppInfo(AppId.Autodesk_TrueView);
				if (TrueView != null && TrueView.status == AppStatus.CanUsed)
				{
					string fonts_path = Path.GetDirectoryName(TrueView.exePath) + "\\Fonts";
					if (Directory.Exists(fonts_path))
						ret.Add(fonts_path);
				}
				
				AppItemInfo eDrawings = GetAppInfo(AppId.EDrawings);
				if (eDrawings != null && eDrawings.status == AppStatus.CanUsed)
				{
					string progfiles = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);
					string progfilesx86 = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86);
					
					// Each of the two common program files roots is searched separately, so each
					// can add at most one folder.
					foreach(string checkfolder in new string[]{progfiles, progfilesx86})
					{
						DirectoryInfo di = new DirectoryInfo(checkfolder);
						bool found = false;
						foreach (DirectoryInfo dirinfo1 in di.EnumerateDirectories("EDrawings*", SearchOption.TopDirectoryOnly))
						{
							DirectoryInfo dirinfo = new DirectoryInfo(dirinfo1.FullName);
							foreach (DirectoryInfo dirinfo2 in dirinfo.EnumerateDirectories())
							{
								// Matches any subfolder whose name contains "fonts" in any case.
								// The first match stops the search under the current root.
								if (dirinfo2.Name.ToLowerInvariant().Contains("fonts"))
								{
									ret.Add(dirinfo2.FullName);
									found = true;
									break;
								}
							}
							if (found)
								break;
						}
					}
				}
				
				return ret.IsNullOrEmpty() ? null : ret;
			}
			catch
			{
			}
			return null;
		}
	}
}
