/*
 * Drives installation and removal of a licensed app. RunInstallation opens an XML log beside the
 * executing assembly and hands it to OnInstallImpl. OnInstallImpl resolves activation and settings
 * modes through SetterImporterDef, builds an [Install] ini section, saves install info, prepares
 * the settings folder, registers the serial, can activate silently and applies a Custom.pkg
 * archive. OnSave_InstallInfoData writes those modes and merges iniSetup, so iniSetup must be
 * built before any save reaches it. RemoveInstallation reloads the saved modes and options, and
 * UninstallationHelper deletes logs, scripts, extra utilities, the ini and the app's registry
 * keys.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

using Microsoft.Win32;

using Utils;
using Utils.Controls;

using Definitions = PrintConductor.Definitions;


namespace PrintConductor.Items
{
	/// <summary>
	/// Subclasses supply GetUserAgent. They may set settingsAdditionsWriter to add ini entries and
	/// callbackAppExUtil to process each file extracted from Custom.pkg; a non-OK result from that
	/// callback aborts installation.
	/// </summary>
	public abstract class ConsumerItem: InstallInfo
	{
		/// <summary>
		/// Icon flag passed to Win32.MsgBox for the error alerts shown when a console window
		/// exists.
		/// </summary>
		private const uint MB_ICONERROR = 0x10;


		private UserResourceShareMode activationMode = UserResourceShareMode.AllUsers;
		private UserResourceShareMode settingsMode = UserResourceShareMode.AllUsers;
		/// <summary>
		/// Both flags are nullable so that their ini entries are written only when a caller set a
		/// value; null leaves the entry out of [Install].
		/// </summary>
		internal bool? useCopyOfSourceFile;
		internal bool? CollectUsageMetrics;
		internal abstract string GetUserAgent();


		/// <summary>
		/// Written to [Install] during installation and read back by RemoveInstallation, together
		/// with settingsSourceFile.
		/// </summary>
		internal bool keepPrevSettings;
		internal string settingsSourceFile;
		/// <summary>
		/// Loaded from [General] CfgFlags in RemoveInstallation; installation writes 1 there when
		/// filterParams is set.
		/// </summary>
		public ulong iniCfgFlags;


		private readonly string appID;
		private readonly string publisher;


		private readonly int appVerMajor;
		private readonly int appVerMinor;


		/// <summary>
		/// Holds the [Install] section: built fresh in OnInstallImpl, extended during Custom.pkg
		/// processing and merged into the saved ini by OnSave_InstallInfoData.
		/// </summary>
		private IniFile iniSetup;


		/// <summary>
		/// Filled only by RemoveInstallation; the trial properties below read it, so they give
		/// meaningful values only after a successful load.
		/// </summary>
		internal InstallInfoData installInfoData;
		/// <summary>
		/// Default trial length written into install info; subclasses change it through the
		/// protected TrialPeriodDays setter.
		/// </summary>
		private int trialPeriodDays = 14;


		internal bool filterParams;

		protected Action<IniFile> settingsAdditionsWriter;
		protected Func<string, XmlLogger, RC> callbackAppExUtil;


		internal UserResourceShareMode ActivationMode
		{
			get => activationMode;
			set => activationMode = value;
		}
		internal UserResourceShareMode SettingsMode
		{
			get => settingsMode;
			set => settingsMode = value;
		}
		/// <summary>
		/// AllUsers and CurrentUser both keep settings under the roaming application data folder.
		/// Any other mode puts them in common application data, which OnInstallImpl then clears and
		/// initializes.
		/// </summary>
		internal bool SettingsInAppData
			=> SettingsMode == UserResourceShareMode.AllUsers || SettingsMode == UserResourceShareMode.CurrentUser;
		internal bool SettingsInCommonAppData
			=> !SettingsInAppData;
		/// <summary>
		/// True for AllUsers on any system, and for CurrentUser only on Windows Server; every other
		/// combination counts as per-machine.
		/// </summary>
		internal bool ActivationPerUser
		{
			get
			{
				if (ActivationMode == UserResourceShareMode.AllUsers)
					return true;
				if (ActivationMode == UserResourceShareMode.CurrentUser && OSVersionInfo.IsWindowsServer())
					return true;
				return false;
			}
		}
		internal bool ActivationPerMachine
			=> !ActivationPerUser;
		internal bool TrialActive
			=> installInfoData.appType == AppType.Trial && !TrialExpired;
		/// <summary>
		/// installTime is decoded with DateTime.FromBinary and only whole elapsed days count, so 23
		/// hours after install gives 0.
		/// </summary>
		public int DaysSinceInstall
			=> (DateTime.Now - DateTime.FromBinary((long)installInfoData.installTime)).Days;
		/// <summary>
		/// Example: a 14-day period with 3 elapsed days leaves 11; the value goes negative after
		/// expiry, e.g. -6 on day 20.
		/// </summary>
		public int TrialDaysLeft
			=> installInfoData.trialPeriodDays - DaysSinceInstall;
		/// <summary>
		/// The trial expires on the day the elapsed count reaches the period, e.g. day 14 of 14,
		/// when TrialDaysLeft is 0.
		/// </summary>
		public bool TrialExpired
			=> DaysSinceInstall >= installInfoData.trialPeriodDays;
		public int TrialPeriodDays
		{
			get => trialPeriodDays;
			protected set => trialPeriodDays = value;
		}


		/// <summary>
		/// The base class receives an empty second argument. The ID, publisher and version are also
		/// kept here for logging, registry paths and activation lookups.
		/// </summary>
		public ConsumerItem(
			string app_ID,
			int app_verMajor,
			int app_verMinor,
			bool filter_params_v1,
			string app_publisher
		)
			: base(app_ID, "", app_publisher)
		{
			appID = app_ID;
			publisher = app_publisher;
			appVerMajor = app_verMajor;
			appVerMinor = app_verMinor;
			filterParams = filter_params_v1;
		}


		/// <summary>
		/// Any exception is logged and turned into the generic failure code. The footer and close
		/// run in every case whenever the log was opened, including after an exception.
		/// </summary>
		public RC RunInstallation(bool silenceActivation, bool checkForUpdates,
			string new_ver_url, UserResourceShareMode tryActivationMode,
			UserResourceShareMode type_id, bool nonInteractive
		)
		{
			AppLogger loggerFile = null;
			try {
				OpenInstallLog();
				return OnInstallImpl(loggerFile, silenceActivation, checkForUpdates, new_ver_url, tryActivationMode, type_id, nonInteractive);
			} catch (Exception e) {
				loggerFile?.Error(e.ToString());
				return (RC)1232303173;
			} finally {
				loggerFile?.PrintFooter();
				loggerFile?.Close();
			}
			return (RC)0;


			// The log goes to InstallLog\Log.xml beside the executing assembly, and its header is
			// printed before OnInstallImpl writes any entries.
			void OpenInstallLog()
			{
				AppLogger logger = new AppLogger(appID) {
					VerMajor = appVerMajor,
					VerMinor = appVerMinor
				};
				logger.Loc = FileLogger.Location.ToScriptFolder;
				logger.AppComment = "commercial license";
				loggerFile = logger;
				loggerFile.Open(LongPath.Combine(LongPath.GetDirectoryName(
					Assembly.GetExecutingAssembly().Location
				), @"InstallLog\Log.xml"), out _, out _);
				loggerFile.PrintHeader();
			}
		}
		public virtual RC OnInstallImpl(AppLogger logger, bool silenceActivation, bool checkForUpdates,
			string new_ver_url, UserResourceShareMode tryActivationMode,
			UserResourceShareMode type_id, bool nonInteractive
		)
		{
			logger.Info(string.Format("Installation: silent activation: {0}, check for updates: {1}",
				silenceActivation, checkForUpdates));


			// InterruptAdvisor takes tryActivationMode and type_id as defaults. It reports the
			// effective modes, whether trial mode applies and the registered key, and its return
			// value marks the key as valid, which later gates silent activation.
			Definitions.SetterImporterDef actModInfo = new Definitions.SetterImporterDef(
				appID, appVerMajor, appVerMinor, false, logger, nonInteractive
			);
			UserResourceShareMode curActMode, selSettnsMode;
			bool isTrialMode;
			string registeredKey;
			bool validKeyFound = actModInfo.InterruptAdvisor(
				out curActMode, out selSettnsMode, out isTrialMode, tryActivationMode, type_id, out registeredKey
			);
			activationMode = curActMode;
			settingsMode = selSettnsMode;
			Serial = registeredKey;


			// The "default" message is logged only when trial mode holds and both resolved modes
			// equal the requested defaults.
			if (isTrialMode && activationMode == tryActivationMode && settingsMode == type_id)
				logger.Info(string.Format(
					@"Activation: {0} mode: {1}, Settings mode: {2}. This is default for ""{3}"".",
					isTrialMode ? "Yes" : "No", activationMode, settingsMode, appID
				));
			else logger.Info(string.Format(
				@"Activation: {0} mode: {1}, Settings mode: {2}. Default: Yes, {3}, {4}.",
				isTrialMode ? "Yes" : "No", activationMode, settingsMode, tryActivationMode, type_id
			));


			// A new IniFile is created on each run, so entries from an earlier call are discarded.
			iniSetup = new IniFile();
			iniSetup.SetBool("Install", "CheckForUpdates", checkForUpdates);
			iniSetup.SetString("Install", "Language", InstallationHelper_GetInstallLanguage());
			iniSetup.SetBool("Install", "KeepPrevInstallationSettings", keepPrevSettings);
			iniSetup.SetString("Install", "ImportSettingsFrom", settingsSourceFile);
			if (useCopyOfSourceFile.HasValue)
				iniSetup.SetBool("Install", "UseCopyOfTheSourceFile", useCopyOfSourceFile.Value);
			if (CollectUsageMetrics.HasValue)
				iniSetup.SetBool("Install", "CollectUsageMetrics", CollectUsageMetrics.Value);
			// The install time is stored as its 64-bit DateTime.ToBinary value, formatted as 16
			// hex digits.
			iniSetup.SetLong("Install", "InstallTime", DateTime.Now.ToBinary(), 0, "{0:X16}");
			// The subclass hook runs last, so it can add to or overwrite the entries above before
			// the file is saved.
			settingsAdditionsWriter?.Invoke(iniSetup);


			// A failed save aborts installation after alerting the user. A Win32 message box is
			// used when a console window is present, otherwise a RichMsgBox.
			if (SaveToFile() != (RC)RC.EC.OK)
			{
				if (SystemConsole.HasConsoleHWND())
					Win32.MsgBox("Severe error (Write install info error!). Please, reinstall " + appID, "Alert", MB_ICONERROR);
				else RichMsgBox.Show("Severe error (Write install info error!). Please, reinstall " + appID, "Alert", RichMsgBox.ButtonKind.OK, System.Windows.MessageBoxImage.Error);


				logger.Fatal("InstallationHelper create .ini error");
				return (RC)1232303173;
			}
			else logger.Ok("Installation data created");


			// Only common application data settings are reset here: the folder is cleared first,
			// then OnInstall creates the app settings. A clear failure is only logged, while an
			// OnInstall failure aborts.
			if (SettingsInCommonAppData)
			{
				ConsumerItem.AuthenticationStatusRecord config = new ConsumerItem.AuthenticationStatusRecord(SettingsInCommonAppData, appID);
				string custErrorMsg;
				// EraseCustomFiles may supply its own success text through custErrorMsg; the base
				// version leaves it null, so the folder-cleared message is logged.
				if (EraseCustomFiles(config, logger, out custErrorMsg))
				{
					if (custErrorMsg != null)
						logger.Ok(custErrorMsg);
					else logger.Ok(@"Folder """ + config.FolderPath + @""" cleared");
				}
				else logger.Error(@"Clear folder """ + config.FolderPath + @""" failed");


				RC winErr = config.OnInstall(out custErrorMsg);
				if (winErr != (RC)RC.EC.OK)
				{
					if (SystemConsole.HasConsoleHWND())
						Win32.MsgBox("Installation error: " + winErr.GetDescription() + "\n" + custErrorMsg + "\n", "Alert", MB_ICONERROR);
					else RichMsgBox.Show("Installation error: " + winErr.GetDescription() + "\n" + custErrorMsg + "\n", "Alert", RichMsgBox.ButtonKind.OK, System.Windows.MessageBoxImage.Error);


					logger.Fatal("Installation error: " + winErr.GetDescription() + "\n" + custErrorMsg);
					return (RC)1232303173;
				}
				else logger.Ok("App settings created");
			}


			// Sends a request to new_ver_url with the subclass user agent and discards the
			// response; any exception is logged and installation continues.
			if (checkForUpdates)
			{
				try
				{
					string dontCare;
					WebClientEx wc = new WebClientEx();
					wc.GetFile(out dontCare, new_ver_url, GetUserAgent());
					logger.Ok("SEO Ok");
				}
				catch (Exception e) {
					logger.Error("SEO err: " + e.ToString());
				}
			}


			// Any previous Serial value is removed before writing, so an empty key leaves no
			// Serial entry behind.
			Win32.RemoveRegEntry(RegistryHive.LocalMachine, @"Software\zenbeZo\" + appID, "Serial", RegistryView.Default);
			if (!string.IsNullOrEmpty(Serial))
				Registry.SetValue(Registry.LocalMachine + @"\Software\zenbeZo\" + appID, "Serial", Serial);
			logger.Ok("Registry completed");


			// Log output is redirected into a record that starts as an error. It changes to
			// success only when the key is valid and ReadAdvisor accepts it, and RestoreOutput
			// then ends the redirection.
			if (silenceActivation) {
				XmlLogger.Rec rec = (logger as XmlLogger).RedirectOutputTo((logger as XmlLogger).NewRec_Error("Silent activation failed"));
				if (validKeyFound) {
					if (actModInfo.ReadAdvisor(Serial,
						ResolverImporter.SearchAdvisor(
							appID, appVerMajor, appVerMinor, Utils.Func.GetBuildNumberAsShortTimestamp(null), "c", 0, Serial, null
						)
					))
						rec.Set("Silent activation completed", "io");
				}
				else logger.Warning("Invalid registration key \"" + Serial + "\"");
				(logger as XmlLogger).RestoreOutput(rec, null);
			}


			string progdir = LongPath.GetDirectoryName(
				Assembly.GetExecutingAssembly().Location
			);
			// An optional Custom.pkg beside the executable is extracted to a unique temp folder
			// and each entry is routed by its path. The package and the temp folder are deleted
			// only when every step succeeds, because the error returns come first.
			string fnPackle = progdir + @"\Custom.pkg";
			if (fnPackle.FileExists())
			{
				logger.Info("Applying Custom.pkg");


				string tmp2Folder = LongPath.GetTempPath().GetUniqueFolder(appID, true);
				RC lastError = Archive.ExtractFilesByMaskTo(fnPackle,
					tmp2Folder, out List<Archive.Entry> fileEntries, new Archive.ExtractFilesParam()
				);
				if (lastError != (RC)RC.EC.OK) {
					logger.Error("Custom.pkg extract error");
					return lastError;
				}


				string csScriptsFolder = TaskProcessor.Common.GetCsScriptFolder();
				csScriptsFolder.CreateFolder();


				int utilNo = 0;
				bool setData = false;
				// A Custom.ini becomes the settings file and may copy its Interface Customer entry
				// into [Install]. Paths containing cs-scripts go to the script folder. Paths
				// containing extutils are copied beside the executable and listed as ExtUtils_0,
				// ExtUtils_1 and so on, which UninstallationHelper later deletes. The checks run
				// in that order, so a Custom.ini under cs-scripts is treated as Custom.ini.
				foreach (Archive.Entry entry in fileEntries)
				{
					string saveFilePath = null;


					if (Path.GetFileName(entry.path).Equals("Custom.ini", StringComparison.InvariantCultureIgnoreCase))
					{
						AuthenticationStatusRecord customizationDat = new AuthenticationStatusRecord(SettingsInCommonAppData, appID);
						if (customizationDat.LoadFromFile(entry.path))
						{
							customizationDat.SaveToFile(customizationDat.FilePath);
							saveFilePath = customizationDat.FilePath;


							if (customizationDat.EntryExists("Interface", "Customer", -1))
							{
								iniSetup.CopyEntryFrom(customizationDat, "Interface", "Install", "Customer");
								setData = true;
							}
						}
					}
					else if (entry.path.IndexOf("cs-scripts", 0, StringComparison.InvariantCultureIgnoreCase) != -1)
					{
						entry.path.CopyFile(saveFilePath = csScriptsFolder + @"\" + Path.GetFileName(entry.path));
					}
					else if (entry.path.IndexOf("extutils", 0, StringComparison.InvariantCultureIgnoreCase) != -1)
					{
						if (entry.path.CopyFile(saveFilePath = LongPath.Combine(progdir, LongPath.GetFileName(entry.path))))
						{
							iniSetup.SetString("Install", string.Format("ExtUtils_{0}", utilNo++),
								LongPath.GetFileName(entry.path)
							);
							setData = true;
						}
					}


					// Each saved file is passed to callbackAppExUtil. Without a callback the
					// result counts as OK, and the first non-OK result stops installation.
					if (saveFilePath != null)
						if ((lastError = callbackAppExUtil?.Invoke(saveFilePath, logger as XmlLogger) ?? (RC)RC.EC.OK) != (RC)RC.EC.OK)
							return lastError;
				}
				// Install info is saved a second time only when Custom.pkg added [Install]
				// entries.
				if (setData)
					SaveToFile();


				fnPackle.DeleteFile();
				tmp2Folder.DeleteFolder();
				logger.Ok("Custom.pkg completed");
			}


			logger.Ok("Installation completed");
			return (RC)RC.EC.OK;
		}
		/// <summary>
		/// Hook for clearing the settings folder: it returns false on failure and may set res to a
		/// success message that replaces the default log line.
		/// </summary>
		protected virtual bool EraseCustomFiles(AuthenticationStatusRecord last, XmlLogger cust, out string res)
		{
			res = null;
			return last.ClearFolder_Logged(cust);
		}


		/// <summary>
		/// Versions and modes are stored as bytes and the trial period as a short, so only their
		/// low bits are kept. The [Install] entries gathered in iniSetup are merged into reg.
		/// </summary>
		public override void OnSave_InstallInfoData(ref InstallInfoData config, IniFile reg)
		{
			config.appType = AppType.Installation;
			config.appVersionMajor = (byte)appVerMajor;
			config.appVersionMinor = (byte)appVerMinor;


			config.activationMode = (byte)activationMode;
			config.settingsMode = (byte)settingsMode;


			config.trialPeriodDays = (short)TrialPeriodDays;
			if (filterParams)
				reg.SetLong("General", "CfgFlags", 1);


			reg.Add(iniSetup, true);
		}
		/// <summary>
		/// Reads the modes and key with CurrentUser defaults and calls CollectAdvisor. It then
		/// deletes the InstallLog and cs-scripts folders, each listed ExtUtils_ file, the ini and
		/// the app's registry subkeys in both hives. Any exception silently skips the remaining
		/// steps.
		/// </summary>
		public virtual void UninstallationHelper(bool dontRemoveSharedStuff, string source, string dest)
		{
			try
			{
				Definitions.SetterImporterDef actModInfo = new Definitions.SetterImporterDef(
					appID, appVerMajor, appVerMinor, false, new XmlLogger(), dontRemoveSharedStuff
				);
				UserResourceShareMode curActMode, selSettnsMode;
				bool isTrialMode;
				string registeredKey;
				actModInfo.InterruptAdvisor(
					out curActMode, out selSettnsMode, out isTrialMode, UserResourceShareMode.CurrentUser, UserResourceShareMode.CurrentUser, out registeredKey
				);
				activationMode = curActMode;
				settingsMode = selSettnsMode;
				Serial = registeredKey;


				string regNum;
				actModInfo.CollectAdvisor(GetUserAgent(), out regNum);


				string progdir = LongPath.GetDirectoryName(
					Assembly.GetExecutingAssembly().Location
				);
				LongPath.Combine(progdir, @"InstallLog").DeleteFolder();
				LongPath.Combine(progdir, @"cs-scripts").DeleteFolder();


				string iniPath = GetPath();
				// The ini is read before it is deleted below, because it holds the list of extra
				// utilities that installation copied.
				List<string> utilities = IniFile.FromFile(iniPath)?.GetStringEntriesList("Install", "ExtUtils_");
				if (!utilities.IsNullOrEmpty())
					foreach (string util in utilities)
						LongPath.Combine(progdir, util).DeleteFile();
				iniPath.DeleteFile();


				// Sends a request to source with the user agent; the response is ignored.
				new WebClientEx().GetFile(out _, source, GetUserAgent());
				Win32.RemoveRegSubKeys(RegistryHive.LocalMachine, @"Software\zenbeZo", appID, RegistryView.Default);
				Win32.RemoveRegSubKeys(RegistryHive.CurrentUser, @"Software\zenbeZo", appID, RegistryView.Default);
				// In a 64-bit process the 32-bit registry view is cleared too, because the Default
				// view there covers only the 64-bit view.
				if (IntPtr.Size == 8)
				{
					Win32.RemoveRegSubKeys(RegistryHive.LocalMachine, @"Software\zenbeZo", appID, RegistryView.Registry32);
					Win32.RemoveRegSubKeys(RegistryHive.CurrentUser, @"Software\zenbeZo", appID, RegistryView.Registry32);
				}
			}
			catch {}
		}


		/// <summary>
		/// Loads install info, then reads flags and install options from the loaded ini. On failure
		/// errMsg joins the base message (or "Error:" when that is empty), the code description and
		/// a reinstall hint.
		/// </summary>
		public RC RemoveInstallation(out string errMsg)
		{
			errMsg = "";
			installInfoData = new InstallInfoData();
			RC retResult = base.LoadFromFile(ref installInfoData, out var erm);
			if (retResult != (RC)RC.EC.OK)
			{
				if (erm.IsNullOrEmpty()) erm = "Error:";
				errMsg = erm
				+ "\n" + retResult.GetDescription()
				+ "\n\nPlease, reinstall " + appID;
				return (RC)1232303173;
			}


			iniCfgFlags = (ulong)loadedIni.GetLong("General", "CfgFlags", 0);
			activationMode = (UserResourceShareMode)installInfoData.activationMode;
			settingsMode = (UserResourceShareMode)installInfoData.settingsMode;
			keepPrevSettings = loadedIni.GetBool("Install", "KeepPrevInstallationSettings", false);
			settingsSourceFile = loadedIni.GetString("Install", "ImportSettingsFrom", "");
			return (RC)0;
		}
		/// <summary>
		/// In a 64-bit process the value is read from the 32-bit registry view; any exception or
		/// missing value yields "en".
		/// </summary>
		private string InstallationHelper_GetInstallLanguage()
		{
			string lang = null;
			try
			{
				if (IntPtr.Size == 8)
					lang = Win32.RegGetValue(RegistryHive.LocalMachine, @"Software\zenbeZo\" + appID + @"\General", "LangID", "en", RegistryView.Registry32) as string;
				else
					lang = Registry.GetValue(Registry.LocalMachine + @"\Software\zenbeZo\" + appID + @"\General", "LangID", null) as string;
			} catch {}
			return lang ?? "en";
		}


		/// <summary>
		/// The settings file is named after the app and placed in a subfolder of the same name.
		/// That subfolder sits in common application data when is_config is true, otherwise in
		/// roaming application data.
		/// </summary>
		public class AuthenticationStatusRecord: AppSettings
		{
			public AuthenticationStatusRecord(bool is_config, string app_subDir_and_fileBasename)
			{
				Fid = is_config ? Environment.SpecialFolder.CommonApplicationData : Environment.SpecialFolder.ApplicationData;
				SubFolderName = FileName = app_subDir_and_fileBasename;
				Setup(null);
			}
		}
	}
}
