/*
 * Finds where a fixed set of applications is installed on a Windows machine, which file version
 * each has, and whether that version is usable. A static table holds one AppItemInfo per AppId.
 * GetAppInfo indexes that table in a per-instance dictionary on first use, then calls Fill on the
 * requested entry before returning it. Fill resolves exePath through an automation ProgID, App
 * Paths or other registry keys, reads the file version into a decimal such as 16.0, and derives
 * status, servicePack and fullname from it. Each entry is filled only once, and because the table
 * is static, every AppsInfo instance shares the same filled entries.
 */
#pragma warning disable 168,169,414,219
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;

namespace Utils
{
	public class AppsInfo
	{
		/// <summary>
		/// Returns null for an AppId that is not in the table. Otherwise it returns the shared
		/// entry after Fill, so the first call for an entry does the registry and file work and
		/// later calls get the cached result.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public AppItemInfo GetAppInfo(AppId app)
		{
			// The dictionary is built lazily on the first call. Add throws on a repeated key, so
			// each AppId must appear only once in applicationsArray.
			if (this.applications == null)
			{
				this.applications = new Dictionary<AppId, AppItemInfo>();
				AppItemInfo[] array = AppsInfo.applicationsArray;
				for (int i = 0; i < array.Length; i++)
				{
					AppItemInfo appItemInfo = array[i];
					this.applications.Add(appItemInfo.type, appItemInfo);
				}
			}
			if (!this.applications.ContainsKey(app))
			{
				return null;
			}
			AppItemInfo appItemInfo2 = this.applications[app];
			appItemInfo2.Fill();
			return appItemInfo2;
		}

		/// <summary>
		/// Six AppIds count here. Fill gives only these the App Paths fallback, the service-pack
		/// check and the release suffix on fullname.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsMsOffice(AppId AppId)
		{
			return AppId == AppId.Word || AppId == AppId.Excel || AppId == AppId.PowerPoint || AppId == AppId.Outlook || AppId == AppId.Publisher || AppId == AppId.Visio;
		}

		/// <summary>
		/// Gathers at most four folders: a Fonts folder next to the AutoCad and Autodesk_TrueView
		/// executables, and up to one matching folder per common program files root for EDrawings.
		/// An entry counts only when GetAppInfo reports CanUsed. Null comes back both when nothing
		/// exists and when any exception is thrown, so callers cannot tell the two apart.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public List<string> CollectCADFontFolders()
		{
			try
			{
				List<string> list = new List<string>();
				AppsInfo.AppItemInfo appsInfo = this.GetAppInfo(AppId.AutoCad);
				if (appsInfo != null && appsInfo.status == AppStatus.CanUsed)
				{
					// GetDirectoryName strips the file name, so C:\App\x.exe gives C:\App, and
					// Fonts is appended. The folder is added only if it exists.
					string path = Path.GetDirectoryName(appsInfo.exePath) + "\\Fonts";
					if (Directory.Exists(path))
					{
						list.Add(path);
					}
				}
				AppsInfo.AppItemInfo appsInfo2 = this.GetAppInfo(AppId.Autodesk_TrueView);
				if (appsInfo2 != null && appsInfo2.status == AppStatus.CanUsed)
				{
					string path2 = Path.GetDirectoryName(appsInfo2.exePath) + "\\Fonts";
					if (Directory.Exists(path2))
					{
						list.Add(path2);
					}
				}
				AppsInfo.AppItemInfo appsInfo3 = this.GetAppInfo(AppId.EDrawings);
				if (appsInfo3 != null && appsInfo3.status == AppStatus.CanUsed)
				{
					string folderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);
					string folderPath2 = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86);
					foreach (string text in new string[]
					{
						folderPath,
						folderPath2
					})
					{
						DirectoryInfo directoryInfo = new DirectoryInfo(text);
						// found is reset for each root, so a root adds at most one folder: the
						// first child whose lower-cased name contains the marker, taken from the
						// first shared folder that has such a child.
						bool found = false;
						foreach (DirectoryInfo directoryInfo2 in directoryInfo.EnumerateDirectories("SolidWorks Shared*", SearchOption.TopDirectoryOnly))
						{
							DirectoryInfo directoryInfo3 = new DirectoryInfo(directoryInfo2.FullName);
							foreach (DirectoryInfo directoryInfo4 in directoryInfo3.EnumerateDirectories())
							{
								if (directoryInfo4.Name.ToLowerInvariant().Contains("edrawing"))
								{
									list.Add(directoryInfo4.FullName);
									found = true;
									break;
								}
							}
							if (found)
							{
								break;
							}
						}
					}
				}
				// An empty list becomes null, the same result as the exception path.
				return list.IsNullOrEmpty<string>() ? null : list;
			}
			catch
			{
			}
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public AppsInfo()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static AppsInfo()
		{
		}

		/// <summary>
		/// Per-instance index over the static table, filled on the first GetAppInfo call.
		/// </summary>
		private Dictionary<AppId, AppsInfo.AppItemInfo> applications;

		/// <summary>
		/// Each row gives an AppId, display name, executable name, automation ProgID and a
		/// '|'-separated list of extensions and class names. An empty ProgID sends Fill to the
		/// type-specific registry or path branches instead of the automation lookup.
		/// </summary>
		private static AppsInfo.AppItemInfo[] applicationsArray = new AppsInfo.AppItemInfo[]
		{
			new AppsInfo.AppItemInfo(AppId.Word, Localizer.Formatter.loci0, "WINWORD.EXE", "Word.Application", "*.doc|*.docx|Word.Document.*"),
			new AppsInfo.AppItemInfo(AppId.Excel, Localizer.Formatter.loci1, "EXCEL.EXE", "Excel.Application", "*.xls|*.xlsx|Excel.Sheet.*"),
			new AppsInfo.AppItemInfo(AppId.PowerPoint, Localizer.Formatter.loci2, "POWERPNT.EXE", "PowerPoint.Application", "*.ppt|*.pptx|PowerPoint.Slide.*"),
			new AppsInfo.AppItemInfo(AppId.Outlook, Localizer.Formatter.loci3, "OUTLOOK.EXE", "Outlook.Application", ""),
			new AppsInfo.AppItemInfo(AppId.Publisher, Localizer.Formatter.loci4, "MSPUB.EXE", "Publisher.Application", "*.pub"),
			new AppsInfo.AppItemInfo(AppId.Visio, Localizer.Formatter.loci5, "VISIO.EXE", "Visio.Drawing", "*.vsd|*.vsdx|*.vsdm|Visio.Drawing.*|Visio.Stencil.*"),
			new AppsInfo.AppItemInfo(AppId.OneNote, Localizer.Formatter.loci6, "", "OneNote.Application.12", "*.one"),
			new AppsInfo.AppItemInfo(AppId.MsProject, Localizer.Formatter.loci7, "", "MSProject.Application", "*.mpp"),
			new AppsInfo.AppItemInfo(AppId.WordPad, Localizer.Formatter.loci8, "", "", "*.rtf"),
			new AppsInfo.AppItemInfo(AppId.Notepad, Localizer.Formatter.loci9, "", "", "*.txt"),
			new AppsInfo.AppItemInfo(AppId.AcrobatReader, Localizer.Formatter.loci10, "", "", "AcroExch.Document.11"),
			new AppsInfo.AppItemInfo(AppId.Acrobat, Localizer.Formatter.loci11, "", "Acrobat.Document.11", "AcroExch.Document.11"),
			new AppsInfo.AppItemInfo(AppId.AutoCad, Localizer.Formatter.loci12, "", "ACAD.Application.21", "*.dwg|AutoCAD.drawing.21|AutoCAD.drawing.22|AutoCAD.drawing.23|AutoCAD.drawing.24|AutoCAD.drawing.25|AutoCAD.drawing.26|AutoCAD.drawing.27|AutoCAD.drawing.28|AcDbDoc"),
			new AppsInfo.AppItemInfo(AppId.Autodesk_TrueView, Localizer.Formatter.loci13, "", "autodesk.FieldDocuments.1", "*.dwg|AutoCAD.drawing.21|AutoCAD.drawing.22|AutoCAD.drawing.23|AutoCAD.drawing.24|AutoCAD.drawing.25|AutoCAD.drawing.26|AutoCAD.drawing.27|AutoCAD.drawing.28|AcDbDoc"),
			new AppsInfo.AppItemInfo(AppId.AutodeskInventor, Localizer.Formatter.loci14, "", "ANY_APP.Application", ".ipn"),
			new AppsInfo.AppItemInfo(AppId.AutodeskInventorView, Localizer.Formatter.loci14, "", ".ipn.idw", ".idw"),
			new AppsInfo.AppItemInfo(AppId.DesignReview, Localizer.Formatter.loci15, "", ".EXW.DWF", ".dwf|.dwfx|Design.Review.Document.1"),
			new AppsInfo.AppItemInfo(AppId.CorelDRAW, Localizer.Formatter.loci16, "corelscr.exe", "CorelDRAW.Application.20", "*.cdr"),
			new AppsInfo.AppItemInfo(AppId.OpenOffice, Localizer.Formatter.loci17, "Applications\\soffice.exe\\shell\\open\\command", "Applications\\soffice.exe\\shell\\open\\command", "*.ott|*.odt|*.ods|*.odp"),
			new AppsInfo.AppItemInfo(AppId.GhostScript, Localizer.Formatter.loci18, "", "", ""),
			new AppsInfo.AppItemInfo(AppId.GhostPCL, Localizer.Formatter.loci19, "", "", ""),
			new AppsInfo.AppItemInfo(AppId.NuancePDF, Localizer.Formatter.loci20, "", ".pdf", "AcroExch.Document.11"),
			new AppsInfo.AppItemInfo(AppId.EDrawings, Localizer.Formatter.loci21, "", "SolidWorks.eDrawings.1", "*.dwg|AutoCAD.drawing.21|AutoCAD.drawing.22|AutoCAD.drawing.23|AutoCAD.drawing.24|AutoCAD.drawing.25|AutoCAD.drawing.26|AutoCAD.drawing.27|AutoCAD.drawing.28|AcDbDoc"),
			new AppsInfo.AppItemInfo(AppId.MathCADPrime, Localizer.Formatter.loci24, "", "MathCAD Prime Document", "*.mcdx"),
			new AppsInfo.AppItemInfo(AppId.SolidWorks, Localizer.Formatter.loci25, "", "SLDWORKS.AppProxy.28", ".sldprt|.prt|.sldasm|.asm"),
			new AppsInfo.AppItemInfo(AppId.SolidEdge, Localizer.Formatter.loci26, "", "SolidEdge.DraftDocument.107", ".DFT|.PAR|.PSM|.ASM"),
			new AppsInfo.AppItemInfo(AppId.Chrome, Localizer.Formatter.loci27, "", "", "")
		};

		/// <summary>
		/// Describes one application and, once Fill has run, its resolved path, version and
		/// usability.
		/// </summary>
		public class AppItemInfo
		{
			/// <summary>
			/// Starts with fullname equal to name, an empty exePath, version 0.0 and x64 true.
			/// status and servicePack keep their defaults until Fill changes them.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			internal AppItemInfo(AppId type, string name, string exeName, string progId, string exts)
			{
				this.version = new Version();
				this.x64 = true;
				this.type = type;
				this.name = name;
				this.exeName = exeName;
				this.progId = progId;
				this.exts = exts;
				this.fullname = name;
				this.exePath = "";
			}

			/// <summary>
			/// Searches one registry view for a subkey whose name contains the marker text, and
			/// returns true only when the DLL path built from its GS_LIB value exists. pathToGs and
			/// verGs are written through their refs, so the caller's exePath and version decimal
			/// can change even on a false result. Exceptions are swallowed.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private bool LookupGhostscript(ref string pathToGs, ref decimal verGs, RegistryView registryView)
			{
				try
				{
					RegistryKey registryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, registryView);
					registryKey = registryKey.OpenSubKey("Software\\Artifex");
					if (registryKey != null)
					{
						string[] subKeyNames = registryKey.GetSubKeyNames();
						for (int i = 0; i < subKeyNames.Length; i++)
						{
							if (subKeyNames[i].Contains("Ghostscript"))
							{
								try
								{
									registryKey = registryKey.OpenSubKey(subKeyNames[i]);
									if (registryKey != null)
									{
										string text;
										if ((text = (registryKey.GetValue("GS_DLL") as string)) != null)
										{
											// TryParse sets verGs to zero when GS_DLL is not a
											// number. Fill later replaces it with the file version
											// when that version is non-zero.
											decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out verGs);
										}
										pathToGs = (registryKey.GetValue("GS_LIB") as string);
										// Quotes are removed before splitting, so
										// "C:\gs\lib;C:\gs\fonts" becomes C:\gs\lib;C:\gs\fonts.
										pathToGs = pathToGs.Trim(new char[]
										{
											'"'
										});
										// The parent of the first folder before a ';' is taken as
										// the install root.
										int num = pathToGs.LastIndexOf(";");
										if (num != -1)
										{
											// The part before the first ';' loses any trailing
											// backslash, and its parent folder becomes the root.
											// The bin DLL for the view's bitness is then appended,
											// so C:\gs\lib;... gives C:\gs\bin\gsdll64.dll in the
											// 64-bit view.
											pathToGs = Path.GetDirectoryName(pathToGs.Substring(0, pathToGs.IndexOf(';')).TrimEnd(new char[] { '\\' })) + ((registryView == RegistryView.Registry64) ? "\\bin\\gsdll64.dll" : "\\bin\\gsdll32.dll");
											return File.Exists(pathToGs);
										}
										// A GS_LIB value without any ';' counts as not found.
										return false;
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
				return false;
			}

			/// <summary>
			/// Reads the default value of the App Paths subkey for appName in the local machine
			/// hive. It returns an empty string when the value is missing, is not a string, or the
			/// read throws, so callers only need an IsNullOrEmpty check.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			private string LookupMsOfficeApp(string appName)
			{
				try
				{
					string text;
					if ((text = (Win32.RegGetValue(RegistryHive.LocalMachine, "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\App Paths\\" + appName, "", "", RegistryView.Default) as string)) != null)
					{
						return text;
					}
				}
				catch
				{
				}
				return "";
			}

			/// <summary>
			/// Resolves exePath, version, status and display names once. opened is set first, so a
			/// repeat call, even after an early return, does nothing.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void Fill()
			{
				if (this.opened)
				{
					return;
				}
				this.opened = true;
				// d starts at 1.0 (value 10 with scale 1) and carries the version as major.minor.
				// It is used as is when the file has no version numbers.
				decimal d = new decimal(10, 0, 0, false, 1);
				if (!this.progId.IsNullOrEmpty())
				{
					// With a ProgID, the automation helper's path is tried first. The App Paths or
					// command-key lookups run only when that gives nothing.
					Win32.OLEAutomationHelper oleautomationHelper = new Win32.OLEAutomationHelper(this.progId, null);
					if (oleautomationHelper.GetApplicationPath())
					{
						this.exePath = oleautomationHelper.applicationPath;
					}
					if (this.exePath.IsNullOrEmpty())
					{
						if (AppsInfo.IsMsOffice(this.type))
						{
							switch (this.type)
							{
							case AppId.Word:
								this.exePath = this.LookupMsOfficeApp("WinWord.exe");
								break;
							case AppId.Excel:
								this.exePath = this.LookupMsOfficeApp("Excel.exe");
								break;
							case AppId.PowerPoint:
								this.exePath = this.LookupMsOfficeApp("PowerPnt.exe");
								break;
							case AppId.Outlook:
								this.exePath = this.LookupMsOfficeApp("Outlook.exe");
								break;
							case AppId.Publisher:
								this.exePath = this.LookupMsOfficeApp("MSPub.exe");
								break;
							case AppId.Visio:
								this.exePath = this.LookupMsOfficeApp("Visio.exe");
								// If the first App Paths name is not registered, a second name is
								// tried.
								if (this.exePath.IsNullOrEmpty())
								{
									this.exePath = this.LookupMsOfficeApp("Visio2010View.exe");
								}
								break;
							}
						}
						else if (this.type == AppId.OpenOffice)
						{
							this.exePath = this.LookupMsOfficeApp("Applications\\soffice.exe\\shell\\open\\command");
						}
					}
					if (this.type == AppId.OpenOffice)
					{
						// The command string is cut right after the 11-character executable name,
						// and a leading quote is dropped. For example, "C:\P\soffice.exe" -o "%1"
						// becomes C:\P\soffice.exe.
						int num = this.exePath.IndexOf("soffice.exe", StringComparison.OrdinalIgnoreCase);
						if (num != -1)
						{
							this.exePath = this.exePath.Substring(0, num + 11).TrimStart(new char[] { '"' });
						}
					}
					else if (this.type == AppId.AutoCad)
					{
						// exeName is replaced by the resolved file name in lower case. The first
						// branch sets a fixed name. The second sets WrongVersion and returns
						// before any version is read. Any other name is appended to the label.
						this.exeName = Path.GetFileName(this.exePath).ToLowerInvariant();
						if (this.exeName == "accore.exe" || this.exeName == "accoreconsole.exe")
						{
							this.name = "BricsCAD";
						}
						else if (this.exeName == "acad.exe" || this.exeName == "accoreconsole.exe")
						{
							this.name = "lisp";
							this.status = AppStatus.WrongVersion;
							return;
						}
						else
						{
							this.name = "AutoCAD " + this.exeName;
						}
					}
					else if (this.type == AppId.EDrawings)
					{
						string text = "eDrawings";
						string text2 = "eDrawings x64";
						this.x64 = true;
						Guid guid = default(Guid);
						// x64 stays true unless the helper returns a CLSID equal to the fixed GUID
						// below, in which case fullname drops the x64 suffix.
						if (oleautomationHelper.GetClsid(ref guid))
						{
							this.x64 = (guid.CompareTo(new Guid(954889784U, 14800, 17656, 170, 61, 230, 69, 5, 178, 230, 224)) != 0);
						}
						this.fullname = (this.x64 ? text2 : text);
					}
				}
				else if (this.type == AppId.AcrobatReader)
				{
					// The open command is usually quoted and followed by arguments. The opening
					// quote is removed and the text is cut at the next quote, so "C:\R\app.exe"
					// "%1" becomes C:\R\app.exe.
					this.exePath = (Registry.GetValue(Registry.ClassesRoot + "\\AcroExch.Document.11\\shell\\Open\\command", "", "") as string);
					if (this.exePath.IsNullOrEmpty())
					{
						return;
					}
					if (this.exePath[0] == '"')
					{
						this.exePath = this.exePath.Remove(0, 1);
					}
					int num2 = this.exePath.IndexOf('"');
					if (num2 != -1)
					{
						this.exePath = this.exePath.Substring(0, num2);
					}
				}
				else if (this.type == AppId.GhostScript)
				{
					// The 64-bit view is tried before the 32-bit one, and the DLL path found
					// becomes exePath, so its file version is what gets read below. If neither
					// view yields an existing DLL, status becomes NotInstalled.
					if (!this.LookupGhostscript(ref this.exePath, ref d, RegistryView.Registry64) && !this.LookupGhostscript(ref this.exePath, ref d, RegistryView.Registry32))
					{
						this.status = AppStatus.NotInstalled;
						return;
					}
				}
				else if (this.type == AppId.GhostPCL)
				{
					// The DLL is expected next to the running assembly. Whether it exists is
					// checked below with the other paths.
					this.exePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\gsdll32.dll";
				}
				else if (this.type == AppId.WordPad)
				{
					this.exePath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\Windows NT\\Accessories\\wordpad.exe";
				}
				else if (this.type == AppId.Notepad)
				{
					this.exePath = (Registry.GetValue(Registry.ClassesRoot + "\\txtfile\\shell\\open\\command", "", "") as string);
					if (this.exePath.IsNullOrEmpty())
					{
						return;
					}
					// Environment references are expanded into a 1024-character buffer. Everything
					// from the last '%' is then cut repeatedly, so
					// %SystemRoot%\system32\notepad.exe %1 ends as the expanded path without its
					// %1 argument.
					StringBuilder stringBuilder = new StringBuilder(1024);
					NativeMethods.ExpandEnvironmentStrings(this.exePath, stringBuilder, stringBuilder.Capacity);
					this.exePath = stringBuilder.ToString();
					for (;;)
					{
						int num3 = this.exePath.LastIndexOf('%');
						if (num3 == -1)
						{
							break;
						}
						this.exePath = this.exePath.Substring(0, num3);
					}
					this.exePath = this.exePath.Trim();
				}
				else if (this.type == AppId.Chrome)
				{
					this.exePath = (Registry.GetValue(Registry.LocalMachine + "\\SOFTWARE\\Clients\\StartMenuInternet\\Google Chrome\\shell\\open\\command", "", "") as string);
					if (this.exePath.IsNullOrEmpty())
					{
						return;
					}
				}
				// Every branch meets here. Without an existing file, status stays at its default,
				// so only a resolvable file can reach CanUsed.
				if (this.exePath.IsNullOrEmpty() || !Func.FileExists(this.exePath))
				{
					return;
				}
				FileVersionInfo versionInfo;
				decimal num6;
				try
				{
					versionInfo = FileVersionInfo.GetVersionInfo(this.exePath);
					if (versionInfo.FileMajorPart != 0 || versionInfo.FileMinorPart != 0)
					{
						// The minor part becomes a fraction by dividing by a power of ten matching
						// its digit count. Major 16, minor 0 gives 16 + 0/10 = 16.0; major 11,
						// minor 23 gives 11 + 23/100 = 11.23.
						num6 = (decimal)Math.Pow(10.0, (double)string.Format("{0}", versionInfo.FileMinorPart).Length);
						d = (decimal)versionInfo.FileMajorPart + (decimal)versionInfo.FileMinorPart / num6;
						this.version = new Version(versionInfo.FileMajorPart, versionInfo.FileMinorPart);
					}
					else
					{
						// With no file version, Version is built from d. The starting 1.0 gives
						// 1.0, and a registry decimal of 9.5 gives 9.5.
						this.version = new Version((int)d, (int)((d - (decimal)((int)d)) * new decimal(10)));
					}
				}
				catch
				{
					// A failed version read returns before CanUsed is set.
					return;
				}
				this.status = AppStatus.CanUsed;
				if (AppsInfo.IsMsOffice(this.type))
				{
					// For major 12, two digits of ProductVersion decide the service pack. In
					// 12.0.4518.1014, characters 5 and 6 are 45, which is under 64, so servicePack
					// is 0; 64 or more gives 2. A ProductVersion of 12 or fewer characters leaves
					// servicePack at 0.
					if ((int)d == 12)
					{
						if (versionInfo.ProductVersion.Length > 12)
						{
							int buildPart;
							if (int.TryParse(versionInfo.ProductVersion.Substring(5, 2), out buildPart) && buildPart < 64)
							{
								this.servicePack = 0;
							}
							else
							{
								this.servicePack = 2;
							}
						}
					}
					else if (d < new decimal(120, 0, 0, false, 1))
					{
						this.servicePack = 0;
					}
					else
					{
						this.servicePack = 2;
					}
					// Anything below 12.0, or with servicePack 0, is marked WrongVersion but keeps
					// its path and version.
					if (d < new decimal(120, 0, 0, false, 1) || this.servicePack == 0)
					{
						this.status = AppStatus.WrongVersion;
					}
					// Only the listed majors get a suffix on fullname; other majors leave it
					// unchanged.
					switch ((int)d)
					{
					case 8:
						this.fullname += " 97";
						return;
					case 9:
						this.fullname += " 2000";
						return;
					case 10:
						this.fullname += " 2002";
						return;
					case 11:
						this.fullname += " 2003";
						return;
					case 12:
						this.fullname += " 2007";
						return;
					case 14:
						this.fullname += " 2010";
						return;
					case 15:
						this.fullname += " 2013";
						return;
					case 16:
						this.fullname += " 2016";
						return;
					}
					return;
				}
				switch (this.type)
				{
				case AppId.AcrobatReader:
				case AppId.Acrobat:
					// 5.0 is the lowest accepted version. fullname shows at most one decimal, so
					// 11.23 appears as 11.2 and 11.0 as 11.
					if (d < new decimal(50, 0, 0, false, 1))
					{
						this.status = AppStatus.WrongVersion;
					}
					this.fullname = this.name + " " + d.ToString("0.#", CultureInfo.InvariantCulture);
					return;
				case AppId.AutoCad:
				case AppId.Autodesk_TrueView:
				{
					// Below 15.0 the entry is marked WrongVersion but still gets its label.
					if (d < new decimal(150, 0, 0, false, 1))
					{
						this.status = AppStatus.WrongVersion;
					}
					// Labels are keyed by major version and first decimal digit, and the first
					// matching row wins.
					AppsInfo.AppItemInfo.VerNames[] array = new AppsInfo.AppItemInfo.VerNames[]
					{
						new AppsInfo.AppItemInfo.VerNames(15, 0, "R15"),
						new AppsInfo.AppItemInfo.VerNames(15, 1, "LT2006"),
						new AppsInfo.AppItemInfo.VerNames(15, 6, "LT2008"),
						new AppsInfo.AppItemInfo.VerNames(16, 0, "R16"),
						new AppsInfo.AppItemInfo.VerNames(16, 1, "LT2009"),
						new AppsInfo.AppItemInfo.VerNames(16, 2, "LT2010"),
						new AppsInfo.AppItemInfo.VerNames(17, 0, "R17"),
						new AppsInfo.AppItemInfo.VerNames(17, 1, "LT2011"),
						new AppsInfo.AppItemInfo.VerNames(17, 2, "LT2012"),
						new AppsInfo.AppItemInfo.VerNames(18, 0, "R18"),
						new AppsInfo.AppItemInfo.VerNames(18, 1, "LT2013"),
						new AppsInfo.AppItemInfo.VerNames(18, 2, "LT2014"),
						new AppsInfo.AppItemInfo.VerNames(19, 0, "R19"),
						new AppsInfo.AppItemInfo.VerNames(19, 1, "LT2015"),
						new AppsInfo.AppItemInfo.VerNames(25, 1, "LT2015"),
						new AppsInfo.AppItemInfo.VerNames(20, 0, "R20"),
						new AppsInfo.AppItemInfo.VerNames(20, 1, "LT2016"),
						new AppsInfo.AppItemInfo.VerNames(28, 0, "CIVIL3D 2019")
					};
					int num7 = (int)d;
					// Only the first decimal digit is kept. d = 18.12 gives num7 18 and num8 1,
					// which matches the LT2013 row.
					int num8 = (int)((d - (decimal)((int)d)) * new decimal(10));
					string text3 = "";
					int j = 0;
					while (j < array.Length)
					{
						if (num7 == (int)array[j].Main && num8 == (int)array[j].Sub)
						{
							text3 = " " + array[j].Name;
							break;
						}
						j++;
					}
					// Without a match, fullname is rebuilt as name_version.digit. For example,
					// name N with version 22.0 and digit 0 gives N_22.0.0.
					if (string.IsNullOrEmpty(text3))
					{
						this.fullname = string.Format("{0}_{1}.{2}", this.name, this.version, num8);
						return;
					}
					this.fullname += text3;
					return;
				}
				case AppId.EDrawings:
				{
					int num9;
					// Majors 27 and 28 map to fixed year numbers, any other major is added to
					// 2000, and SP0 is appended in every case.
					switch ((int)d)
					{
					case 27:
						num9 = 2019;
						break;
					case 28:
						num9 = 2020;
						break;
					default:
						num9 = 2000 + (int)d;
						break;
					}
					this.fullname = string.Format("{0} {1} SP0", this.name, num9);
					return;
				}
				case AppId.NuancePDF:
					// The threshold is 1.2 (12 with scale 1), and fullname is left unchanged here.
					if (d < new decimal(12, 0, 0, false, 1))
					{
						this.status = AppStatus.WrongVersion;
					}
					return;
				case AppId.OneNote:
				case AppId.MsProject:
				case AppId.CorelDRAW:
				case AppId.DesignReview:
				case AppId.OpenOffice:
				case AppId.GhostScript:
				case AppId.SolidWorks:
					// These types show name plus the version with at most one decimal.
					this.fullname = this.name + " " + d.ToString("0.#", CultureInfo.InvariantCulture);
					return;
				// Remaining types, such as Chrome, Notepad and WordPad, keep fullname equal to
				// name.
				default:
					return;
				}
			}

			public AppId type;

			public string name;

			/// <summary>
			/// Display label that starts as name and gets version or release text appended by Fill.
			/// </summary>
			public string fullname;

			public string exePath;

			/// <summary>
			/// '|'-separated extension patterns and class names, exactly as given in the table.
			/// </summary>
			public string exts;

			public Version version;

			/// <summary>
			/// Becomes CanUsed only after an existing file's version is read, and may then drop to
			/// WrongVersion. The Ghostscript and AutoCad branches can set it earlier and return.
			/// </summary>
			public AppStatus status;

			/// <summary>
			/// Set only for the six IsMsOffice types.
			/// </summary>
			public int servicePack;

			private string exeName;

			private string progId;

			/// <summary>
			/// Guards Fill so its lookups run once per entry.
			/// </summary>
			private bool opened;

			/// <summary>
			/// Starts true and changes only in the EDrawings branch.
			/// </summary>
			public bool x64;

			/// <summary>
			/// One row of the AutoCad label table: Main is the major version and Sub the first
			/// decimal digit.
			/// </summary>
			private class VerNames
			{
				[MethodImpl(MethodImplOptions.NoInlining)]
				public VerNames(byte a, byte b, string c)
				{
					this.Main = a;
					this.Sub = b;
					this.Name = c;
				}

				public byte Main;

				public byte Sub;

				public string Name;
			}
		}
	}
}
