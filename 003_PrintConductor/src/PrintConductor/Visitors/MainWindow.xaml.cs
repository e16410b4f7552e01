/*
 * This is the WPF Application for the program, and its startup handler runs the whole start
 * sequence. First it registers crash logging and opens the start log. Next it parses command-line
 * switches; install, uninstall, register and key switches end the process once all arguments are
 * read. Then it checks the installation and loads communicator settings into the shared print
 * engine. After that it enforces a single running instance when configured and sets the UI
 * language. The class also builds web links with an optional tracking query, and provides the
 * window-chrome styling that message boxes use.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Markup;
using System.Windows.Threading;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Dictionaries;
using PrintConductor.Messages;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Styles;
using static PrintConductor.Consumers.HelperComparator;
using PrintConductor.Visitors;
namespace PrintConductor.Visitors
{
	public partial class RequestModelVisitor : System.Windows.Application
	{
		internal const string Name = "Print Conductor";

		/// <summary>
		/// Receives every argument after the executable path, lowercased. Switches are normalized
		/// to a leading '-'.
		/// </summary>
		internal List<string> predicateComparator = new List<string>();

		/// <summary>
		/// The date culture that ErrorComparator passes to the print engine in its loading
		/// settings.
		/// </summary>
		internal string regComparator = "en";

		internal string _TokenComparator = CultureInfo.CurrentCulture.Name;

		internal ThreadContainerMessage templateComparator;

		internal Win32.SingleAppInstance fieldComparator;

		internal StrategyComparator contextComparator = new StrategyComparator("Print Conductor");

		internal HelperComparator m_RoleComparator = new HelperComparator();

		internal TagContainer stateComparator;

		/// <summary>
		/// Builds the version tag used in links. With the defaults the result is "s_pc11.0_c".
		/// Passing ignorecomp false drops the "_c".
		/// </summary>
		private string ReadProperty(int sum_param = 11, int col_Low = 0, bool ignorecomp = true)
		{
			string text = string.Format("s_pc{0}.{1}", sum_param, col_Low);

			if (ignorecomp)
			{
				text += "_c";
			}

			return text;
		}

		/// <summary>
		/// When tracking is off, everything from the first "?utm_" onward is removed, so the link
		/// keeps only its path. Links without that text come back unchanged.
		/// </summary>
		private string ComputeProperty(string v)
		{
			// m_RoleComparator must be non-null here, because it is read without a check.
			if (!m_RoleComparator._ValueComparator)
			{
				int num = v.IndexOf("?utm_");
				if (num != -1)
				{
					v = v.Substring(0, num);
				}
			}
			return v;
		}

		public string IncludeProperty(string last, string pol)
		{
			// The campaign, version tag, language-country pair and id go into percent-encoded
			// braces: %7B, %3D and %7D are '{', '=' and '}'.
			return ComputeProperty($"https://www.docsuite.example/order?utm_source=printconductor&utm_medium=app&utm_campaign={last}&utm_content=%7Bversion%3D{ReadProperty()}%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D%7BID%3D{pol}%7D");
		}

		public static string RemoveProperty()
		{
			return "https://www.docsuite.example/order";
		}

		public string CountProperty(string key, string vis)
		{
			return ComputeProperty($"https://www.docsuite.example/support?utm_source=printconductor&utm_medium=app&utm_campaign={key}&utm_content=%7Bversion%3D{ReadProperty()}%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D%7BID%3D{vis}%7D");
		}

		public string FlushProperty()
		{
			return ComputeProperty($"https://www.docsuite.example/uninstall?utm_source=printconductor&utm_medium=app&utm_campaign=uninstall&utm_content=%7Bversion%3D{ReadProperty()}%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string RevertProperty(string key)
		{
			return ComputeProperty($"https://www.docsuite.example/how-to?utm_source=printconductor&utm_medium=app&utm_campaign={key}&utm_content=%7Bversion%3D{key}%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string ValidateUtils()
		{
			return ComputeProperty($"https://www.docsuite.example/how-to/settings/common-settings?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string TestUtils()
		{
			return ComputeProperty($"https://www.docsuite.example/how-to/settings/print-engine?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string ConcatUtils()
		{
			return ComputeProperty($"https://www.docsuite.example/how-to/settings/file-extension-aliases?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string ForgotUtils()
		{
			return ComputeProperty($"https://www.docsuite.example/how-to/settings/watermarks?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string PrintUtils()
		{
			return ComputeProperty($"https://www.docsuite.example/how-to/settings/pre-print-operations?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D");
		}

		public string EnableUtils(string init)
		{
			// init is a composite format string. Placeholder {0} receives the version tag and {1}
			// the language-country pair, before the tracking strip runs.
			return ComputeProperty(string.Format(init, ReadProperty(), Win32.GetCurrentLangCountryPair()));
		}

		public string AddUtils(string v, string caller)
		{
			// The caller's base link gets its own "?utm_" query, so the strip removes all of it
			// when tracking is off.
			return ComputeProperty(caller + $"?utm_source=printconductor&utm_medium=app&utm_campaign=getnewversion&utm_content=%7Bversion%3D{ReadProperty()}%7D%7Blang%3D{Win32.GetCurrentLangCountryPair()}%7D%7Brequested_version%3D" + "newversion_" + v + "%7D");
		}

		public string PrepareUtils()
		{
			// This link does not go through ComputeProperty, so its query is kept whatever the
			// tracking setting.
			return $"https://www.docsuite.example/news?utm_source=printconductor&utm_medium=app&utm_content=%7Bversion%3D{ReadProperty()}%7D%7Blang%3D" + Win32.GetCurrentLangCountryPair() + "%7D";
		}

		public string ChangeUtils(string v)
		{
			// v is appended as is, for example "?uninstall" during the uninstall switch.
			return "https://www.docsuite.example/printconductor-version-info.txt" + v;
		}

		public string VerifyUtils(string item)
		{
			return "https://www.docsuite.example/printconductor-version-info.xml" + item;
		}

		public string UpdateUtils()
		{
			return "https://www.docsuite.example";
		}

		internal bool PatchUtils()
		{
			ErrorComparator printer = m_RoleComparator._InstanceComparator;
			// True when output goes into one print job, or when page collage is on and the next
			// document does not start on a new sheet.
			return printer.ps.singlePrintJob || (printer.ps.pagesCollage.enabled && !printer.ps.pagesCollage.startNextDocOnNewSheet);
		}

		/// <summary>
		/// On the .NET Framework, these attributes let the handler run for corrupted-state
		/// exceptions as well.
		/// </summary>
		[SecurityCritical]
		[HandleProcessCorruptedStateExceptions]
		private void InitUtils(object sender, UnhandledExceptionEventArgs e)
		{
			// Every failure inside the crash logger is swallowed, so the handler itself cannot
			// throw.
			try
			{
				if (contextComparator == null)
				{
					return;
				}

				contextComparator.RestoreOutput(null, "e");
				// Output goes into a new fatal record while the exception text is written, and the
				// earlier target is restored afterwards.
				XmlLogger.Rec previous = contextComparator.RedirectOutputTo(contextComparator.NewRec_Fatal("An unhandled exception occurred. Print Conductor crashed"));

				if (e.ExceptionObject is Exception exception)
				{
					contextComparator.Error(exception.ToString());
				}

				contextComparator.RestoreOutput(previous, null);
				contextComparator.ConnectProperty();
			}
			catch
			{
			}
		}

		private void CalculateUtils(object sender, StartupEventArgs e)
		{
			// Registered first, so a crash in the rest of startup is still logged.
			AppDomain.CurrentDomain.UnhandledException += InitUtils;

			// Startup cannot go on without the start log. On failure it shows the log folder and
			// error, then ends the process with code 1.
			if (!contextComparator.LogoutProperty(null, out string error, out string logPath))
			{
				Win32.MsgBox(string.Format(Utils.Localization.T._("Can't create {0} start-log file.\nPlease, check write access for folder: \"{1}\"\n{2}\n\n"), Name, LongPath.GetDirectoryName(logPath), error), "Alert", 16u);
				Win32.KillCurrentProcess(1);
			}

			string[] args = Environment.GetCommandLineArgs();

			contextComparator.Info(args.Length > 1 ? string.Format("Started. {0} cmd line params", args.Length) : "Started");
			contextComparator.Info("Built on " + Func.GetBuildTimeAsString(null));

			templateComparator = new ThreadContainerMessage();

			ExitCode? exitCode = null;

			// Starts at 1, because index 0 is the executable path.
			for (int i = 1; i < args.Length; i++)
			{
				string arg = args[i].ToLowerInvariant();

				// A switch needs at least two characters and a '-' or '/' prefix. For example,
				// "/Install" becomes "-install".
				if (arg.Length > 1 && (arg[0] == '-' || arg[0] == '/'))
				{
					arg = "-" + arg.Substring(1);

					switch (arg)
					{
						case "-uninstall":
							templateComparator.ForgotCollection(true, ChangeUtils("?uninstall"), FlushProperty());
							exitCode = default(ExitCode);
							break;

						case "-install":
						{
							bool activate = false;
							bool checkForUpdates = true;
							bool noUpdatesInfo = false;

							// Option words are looked for in every argument, wherever they appear
							// relative to -install.
							foreach (string option in args)
							{
								switch (option.ToLowerInvariant())
								{
									case "activate":
										activate = true;
										break;
									case "keepsfe":
										templateComparator.m_ParameterModel = true;
										break;
									case "noupdatesinfo":
										noUpdatesInfo = true;
										break;
									case "cfu-on":
										checkForUpdates = true;
										break;
									case "cfu-off":
										checkForUpdates = false;
										break;
									case "disable_cum":
										templateComparator.attrModel = false;
										break;
								}
							}

							// noupdatesinfo turns off update checks even if cfu-on is present too.
							if (noUpdatesInfo)
							{
								checkForUpdates = false;
							}

							templateComparator.StopAuthentication(activate, checkForUpdates, ChangeUtils("?welcome"), UserResourceShareMode.AllUsers, UserResourceShareMode.CurrentUser, true);
							exitCode = default(ExitCode);
							break;
						}

						case "-regserver":
						case "-unregserver":
							exitCode = default(ExitCode);
							break;

						case "-savekey":
						{
							ThreadComparator keyStore = new ThreadComparator(Name, 11, 0, true);
							// The next argument is the key if it exists. The loop still processes
							// that argument as an ordinary one.
							if (i < args.Length - 1)
							{
								keyStore.CompareGlobal(args[i + 1]);
							}
							exitCode = default(ExitCode);
							break;
						}
					}
				}

				predicateComparator.Add(arg);
			}

			// Any maintenance switch ends the process after all arguments are handled and the log
			// is closed. The exit code is the enum default.
			if (exitCode.HasValue)
			{
				contextComparator.Close();
				Win32.KillCurrentProcess((int)exitCode.Value);
			}

			// From here on, message boxes get this application's window chrome through
			// CancelUtils.
			contextComparator.RemoveAtExit = false;
			RichMsgBox.SetWindowStyle = CancelUtils;

			// Any result other than the default RC counts as a damaged installation, and the
			// process ends with code 1.
			if (templateComparator.PrepareProperty() != default(RC))
			{
				contextComparator.Fatal("Installation damaged");
				Win32.KillCurrentProcess(1);
			}

			// Communicator settings are loaded into the shared print engine before any window can
			// use it.
			stateComparator = new TagContainer(templateComparator.DestroyAuthentication());
			stateComparator.ValidateProperty(m_RoleComparator._InstanceComparator);
			contextComparator.Info("Communicator settings loaded");

			fieldComparator = new Win32.SingleAppInstance("Global\\PrintConductor.app");
			// A second instance sends a notice to the running one and then exits with code 0.
			if (m_RoleComparator.descriptorComparator && fieldComparator.Opened && !fieldComparator.IsSingleInstance)
			{
				Win32.SingleAppInstance_HWND otherInstance = new Win32.SingleAppInstance_HWND(0x5A6B7C8Du);
				otherInstance.IsSingleInstance();
				contextComparator.Warning("Another copy of \"Print Conductor\" is already running now. This instance will be closed");
				fieldComparator.NotifyRunningInstance((ulong)(long)otherInstance.AnotherInstanceHWND, 0);
				Win32.KillCurrentProcess(0);
			}

			// WPF metadata for a type can be overridden only once, so this is done once during
			// startup. It makes element language, and therefore binding formats, follow the
			// current culture.
			FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement), new FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)));
			contextComparator.Info("Startup completed");
		}

		public void CancelUtils(Window res, WindowChrome_Style.WindowKind vis)
		{
			// This changes the shared style instance before Setup applies it to res.
			WindowChrome_Style style = WindowChrome_Style.Instance;

			res.BorderBrush = new SolidColorBrush(Func.ToColor(0xFF00417Bu));
			res.Background = new SolidColorBrush(Func.ToColor(0xFFE8F3FFu));

			style.BorderBrushActive = new SolidColorBrush(Func.ToColor(0xFF017ACBu));
			style.BorderBrushInactive = new SolidColorBrush(Func.ToColor(0xFF003D65u));
			style.CaptionBrush = new SolidColorBrush(Func.ToColor(0xFF00417Bu));

			// The default window kind gets a taller caption, a thicker border, a 20-pixel icon and
			// the custom caption template. Every other kind gets a 26-pixel caption and a 3-pixel
			// border.
			if (vis == default(WindowChrome_Style.WindowKind))
			{
				style.CaptionHeight = 34;
				style.BorderThickness = new Thickness(5);
				style.IconWidth = style.IconHeight = 20;
				style.CustomCaptionText = Resources["PC_CustomCaption"] as DataTemplate;
			}
			else
			{
				style.CaptionHeight = 26;
				style.BorderThickness = new Thickness(3);
			}

			// Looked up with 'as', so a missing or mistyped resource gives null instead of
			// throwing.
			style.IconSource = Resources["PCLogo"] as ImageSource;
			style.IconMargin = new Thickness(1, 0, 0, 4);
			style.Setup(res, vis, default(WindowChrome_Style.WindowStyle));

			TextOptions.SetTextRenderingMode(res, TextRenderingMode.ClearType);
			TextOptions.SetTextFormattingMode(res, TextFormattingMode.Display);
		}
	}
}
