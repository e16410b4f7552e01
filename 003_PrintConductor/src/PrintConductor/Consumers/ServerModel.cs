/*
 * Installs, loads and removes a product's install data and registry state, with subclasses
 * supplying the user agent. StopAuthentication opens a log next to the assembly and runs
 * OnInstallImpl. That method reads the registration key into the two modes, builds an ini of
 * install options, and saves the install record; OnSave_InstallInfoData fills that record and
 * merges in the ini. It then may create the app settings folder, contact the update address, store
 * the serial in the registry, try silent activation, and apply a Custom.pkg.
 * InstantiateAuthentication reloads the record later, and the trial-day methods are computed from
 * it. ForgotCollection undoes the install.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.Windows;
using Microsoft.Win32;
using PrintConductor.Messages;
using Utils;
using Utils.Controls;

namespace PrintConductor.Consumers
{
	public abstract class ServerModel : InstallInfo
	{
		/// <summary>
		/// Activation mode, which ReadAuthentication tests. Both modes start as per-machine until a
		/// key or loaded record replaces them.
		/// </summary>
		private UserResourceShareMode m_PrinterModel = UserResourceShareMode.PER_MACHINE;

		/// <summary>
		/// Settings mode, which decides whether an app settings folder is created.
		/// </summary>
		private UserResourceShareMode proccesorModel = UserResourceShareMode.PER_MACHINE;

		/// <summary>
		/// Trial length in days, saved into the install record as a short.
		/// </summary>
		private int m_TemplateModel = 14;

		/// <summary>
		/// Written to the install ini only when set; null leaves the entry out.
		/// </summary>
		internal bool? m_ParameterModel;

		internal bool? attrModel;

		/// <summary>
		/// CfgFlags read back by InstantiateAuthentication. m_RepositoryModel writes the value 1
		/// here on save.
		/// </summary>
		public ulong m_InitializerModel;

		/// <summary>
		/// Install options built fresh by OnInstallImpl and merged into the saved ini by
		/// OnSave_InstallInfoData.
		/// </summary>
		private IniFile m_CallbackModel;

		/// <summary>
		/// Install record loaded by InstantiateAuthentication. The trial methods read its install
		/// time and trial days.
		/// </summary>
		internal InstallInfoData m_ErrorModel;

		private readonly string _ItemModel;

		private readonly string m_PoolModel;

		private readonly int m_ParamModel;

		private readonly int messageModel;

		internal bool m_RepositoryModel;

		/// <summary>
		/// Optional hook that adds entries to the install ini after the built-in ones and before it
		/// is saved.
		/// </summary>
		protected Action<IniFile> _FieldModel;

		public ServerModel(string item, int insert_SELECTIONAt, int compstart, bool isparam2, string asset3): base(item, "", asset3)
		{
			_ItemModel = item;
			m_PoolModel = asset3;
			m_ParamModel = insert_SELECTIONAt;
			messageModel = compstart;
			m_RepositoryModel = isparam2;
		}

		/// <summary>
		/// Opens the install log before the install runs and always closes it afterwards. An
		/// exception is logged and returns RC.Error_InstallationError.
		/// </summary>
		public RC StopAuthentication(bool readi, bool calcresult, string util, UserResourceShareMode x2, UserResourceShareMode selection3, bool updatekey4)
		{
			// The logger lives in a struct passed by ref, so it is stored before Open runs. If
			// PopAuthentication throws after that, the finally block can still write the footer
			// and close it.
			PrototypeBase local = default(PrototypeBase);
			local.factoryBase = this;
			local._ConsumerBase = null;
			try
			{
				PopAuthentication(ref local);
				return OnInstallImpl(local._ConsumerBase, readi, calcresult, util, x2, selection3, updatekey4);
			}
			catch (Exception e)
			{
				local._ConsumerBase?.Error(e.ToString());
			}
			finally
			{
				local._ConsumerBase?.PrintFooter();
				local._ConsumerBase?.Close();
			}
			return RC.Error_InstallationError;
		}

		public virtual RC OnInstallImpl(AppLogger setup, bool hasreg, bool isconsumer, string token2, UserResourceShareMode setup3, UserResourceShareMode cust4, bool dox5)
		{
			setup.Info($"Installation: silent activation={hasreg}, check for updates={isconsumer}");
			RegComparatorConsumer verifySerial = new RegComparatorConsumer(_ItemModel, m_ParamModel, messageModel, false, setup, dox5);
			// The modes fall back to the requested defaults when the key gives none. The returned
			// success flag later decides whether silent activation is tried.
			bool isValidKey = verifySerial.NewAuthentication(out var activationMode, out var settingsMode, out var isHomeEdition, setup3, cust4, out var regKey);
			InvokeAuthentication(activationMode);
			SetupAuthentication(settingsMode);
			Serial = regKey;
			// The default message is used only when the activation flag is set and both modes
			// equal the requested defaults.
			if (isHomeEdition && CollectAuthentication() == setup3 && ListAuthentication() == cust4)
			{
				setup.Info($"Activation={(isHomeEdition ? "Yes" : "No")} mode={CollectAuthentication()}, Settings mode={ListAuthentication()}. This is default for \"{_ItemModel}\".");
			}
			else
			{
				setup.Info($"Activation={(isHomeEdition ? "Yes" : "No")} mode={CollectAuthentication()}, Settings mode={ListAuthentication()}. Default: Yes, {setup3}, {cust4}.");
			}

			m_CallbackModel = new IniFile();
			m_CallbackModel.SetBool("Install", "CheckForUpdates", isconsumer);
			m_CallbackModel.SetString("Install", "Language", OrderAuthentication());
			if (m_ParameterModel.HasValue)
			{
				m_CallbackModel.SetBool("Install", "UseCopyOfTheSourceFile", m_ParameterModel.Value);
			}
			if (attrModel.HasValue)
			{
				m_CallbackModel.SetBool("Install", "CollectUsageMetrics", attrModel.Value);
			}
			// Install time is stored as DateTime.ToBinary, written as 16 hex digits.
			m_CallbackModel.SetLong("Install", "InstallTime", DateTime.Now.ToBinary(), 0, "{0:X16}");
			_FieldModel?.Invoke(m_CallbackModel);
			// A nonzero result is fatal. A Win32 box is shown when a console window exists,
			// otherwise a RichMsgBox.
			if (SaveToFile() != 0)
			{
				if (SystemConsole.HasConsoleHWND())
				{
					Win32.MsgBox("Severe error (Write install info error!). Please, reinstall " + _ItemModel, "Alert", 16u);
				}
				else
				{
					RichMsgBox.Show("Severe error (Write install info error!). Please, reinstall " + _ItemModel, "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand);
				}
				setup.Fatal("InstallationHelper create .ini error");
				return RC.Error_InstallationError;
			}
			setup.Ok("Installation data created");
			// Only settings modes other than per-machine and per-user-optional create a settings
			// folder. Inside this branch the folder always lives under CommonApplicationData.
			if (DestroyAuthentication())
			{
				ManagerContainerDic mManager = new ManagerContainerDic(DestroyAuthentication(), _ItemModel);
				// A failed clear is only logged, and installation continues.
				if (TestCollection(mManager, setup, out var stateMsg))
				{
					if (stateMsg != null)
					{
						setup.Ok(stateMsg);
					}
					else
					{
						setup.Ok("Folder \"" + mManager.FolderPath + "\" cleared");
					}
				}
				else
				{
					setup.Error("Clear folder \"" + mManager.FolderPath + "\" failed");
				}
				RC setupResult = mManager.OnInstall(out var setupResultMsg);
				if (setupResult != RC.OK)
				{
					if (SystemConsole.HasConsoleHWND())
					{
						Win32.MsgBox("Installation error: " + setupResult.GetDescription() + "\n" + setupResultMsg + "\n", "Alert", 16u);
					}
					else
					{
						RichMsgBox.Show("Installation error: " + setupResult.GetDescription() + "\n" + setupResultMsg + "\n", "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand);
					}
					setup.Fatal("Installation error: " + setupResult.GetDescription() + "\n" + setupResultMsg);
					return RC.Error_InstallationError;
				}
				setup.Ok("App settings created");
			}
			// The response from the update address is discarded. An exception there is logged and
			// does not stop the install.
			if (isconsumer)
			{
				try
				{
					new WebClientEx().GetFile(out _, token2, GetUserAgent());
					setup.Ok("SEO Ok");
				}
				catch (Exception err)
				{
					setup.Error("SEO err: " + err.ToString());
				}
			}
			// The old serial is removed first and written back only when non-empty, so an empty
			// key leaves no serial value.
			Win32.RemoveRegEntry(RegistryHive.LocalMachine, "Software\\zenbeZo\\" + _ItemModel, "Serial");
			if (!Serial.IsNullOrEmpty())
			{
				Registry.SetValue(Registry.LocalMachine?.ToString() + "\\Software\\zenbeZo\\" + _ItemModel, "Serial", Serial);
			}
			setup.Ok("Registry completed");
			if (hasreg)
			{
				// Log output goes into a record titled as a failure. Only a successful activation
				// retitles it, and the original output is restored in every case.
				XmlLogger.Rec recBack = setup.RedirectOutputTo(setup.NewRec_Error("Silent activation failed"));
				if (isValidKey)
				{
					if (verifySerial.LoginAuthentication(Serial, BaseContainerMessage.PublishAuthentication(_ItemModel, m_ParamModel, messageModel, Func.GetBuildNumberAsShortTimestamp((Assembly)null), "c", 0, Serial)))
					{
						recBack.Set("Silent activation completed", "io");
					}
				}
				else
				{
					setup.Warning("Invalid registration key \"" + Serial + "\"");
				}
				setup.RestoreOutput(recBack, null);
			}
			string assemblyPath2 = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string customPkgPath = assemblyPath2 + "\\Custom.pkg";
			// Custom.pkg next to the assembly is applied once and deleted at the end. An
			// extraction error returns its code and keeps the package.
			if (FSExtensions.FileExists(customPkgPath))
			{
				setup.Info("Applying Custom.pkg");
				string extFolder = FSExtensions.GetUniqueFolder(LongPath.GetTempPath(), _ItemModel, true);
				RC rezUnpack = Archive.ExtractFilesByMaskTo(customPkgPath, extFolder, out var extState, new Archive.ExtractFilesParam());
				if (rezUnpack != 0)
				{
					setup.Error("Custom.pkg extract error");
					return rezUnpack;
				}
				string exportDir = TaskProcessor.Common.GetCsScriptFolder();
				FSExtensions.CreateFolder(exportDir);
				int num = 0;
				bool isChange = false;
				foreach (Archive.Entry e in extState)
				{
					if (System.IO.Path.GetFileName(e.path).Equals("Custom.ini", StringComparison.InvariantCultureIgnoreCase))
					{
						// Here the folder choice follows the settings mode: ApplicationData when
						// DestroyAuthentication is false, CommonApplicationData otherwise.
						ManagerContainerDic customIni = new ManagerContainerDic(DestroyAuthentication(), _ItemModel);
						if (customIni.LoadFromFile(e.path))
						{
							customIni.SaveToFile(customIni.FilePath);
							if (customIni.EntryExists("Interface", "Customer"))
							{
								m_CallbackModel.CopyEntryFrom(customIni, "Interface", "Install", "Customer");
								isChange = true;
							}
						}
					}
					else if (e.path.IndexOf("cs-scripts", 0, StringComparison.InvariantCultureIgnoreCase) != -1)
					{
						// Script files are copied flat into the script folder, keeping only their
						// file names.
						FSExtensions.CopyFile(e.path, exportDir + "\\" + System.IO.Path.GetFileName(e.path));
					}
					else if (e.path.IndexOf("extutils", 0, StringComparison.InvariantCultureIgnoreCase) != -1 && FSExtensions.CopyFile(e.path, LongPath.Combine(assemblyPath2, LongPath.GetFileName(e.path))))
					{
						// Each copied file is recorded as ExtUtils_0, ExtUtils_1 and so on;
						// ForgotCollection reads these names back to delete the files.
						m_CallbackModel.SetString("Install", $"ExtUtils_{num++}", LongPath.GetFileName(e.path));
						isChange = true;
					}
				}
				// The ini is saved a second time only when the package added entries.
				if (isChange)
				{
					SaveToFile();
				}
				FSExtensions.DeleteFile(customPkgPath);
				FSExtensions.DeleteFolder(extFolder);
				setup.Ok("Custom.pkg completed");
			}
			setup.Ok("Installation completed");
			return RC.OK;
		}

		protected virtual bool TestCollection(ManagerContainerDic ident, XmlLogger cust, out string temp)
		{
			temp = null;
			return ident.ClearFolder_Logged(cust);
		}

		/// <summary>
		/// Versions and modes are narrowed to bytes, and the trial days to a short.
		/// </summary>
		public override void OnSave_InstallInfoData(ref InstallInfoData item, IniFile counter)
		{
			item.appType = AppType.WindowsApp;
			item.appVersionMajor = (byte)m_ParamModel;
			item.appVersionMinor = (byte)messageModel;
			item.activationMode = (byte)CollectAuthentication();
			item.settingsMode = (byte)ListAuthentication();
			item.trialPeriodDays = (short)EnableSingleton();
			if (m_RepositoryModel)
			{
				counter.SetLong("General", "CfgFlags", 1L);
			}
			counter.Add(m_CallbackModel, true);
		}

		/// <summary>
		/// Uninstall. Both modes fall back to per-user-optional when the key gives none. Any
		/// exception silently ends the remaining steps.
		/// </summary>
		public virtual void ForgotCollection(bool isvalue, string b, string temp)
		{
			try
			{
				RegComparatorConsumer verifyRegKey = new RegComparatorConsumer(_ItemModel, m_ParamModel, messageModel, false, new XmlLogger(), isvalue);
				verifyRegKey.NewAuthentication(out var activationMode, out var settingsMode, out var isHomeEdition, UserResourceShareMode.PER_USER_OPTIONAL, UserResourceShareMode.PER_USER_OPTIONAL, out var regKey);
				InvokeAuthentication(activationMode);
				SetupAuthentication(settingsMode);
				Serial = regKey;
				verifyRegKey.SetAuthentication(GetUserAgent(), out var str);
				string appPath = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				FSExtensions.DeleteFolder(LongPath.Combine(appPath, "InstallLog"));
				FSExtensions.DeleteFolder(LongPath.Combine(appPath, "cs-scripts"));
				string ini_path = GetPath();
				IniFile settingsIniFile = IniFile.FromFile(ini_path);
				// Reads the ExtUtils_ names written during install, so those copied files are
				// deleted beside the assembly.
				List<string> extUtilsFiles = settingsIniFile?.GetStringEntriesList("Install", "ExtUtils_");
				if (!extUtilsFiles.IsNullOrEmpty())
				{
					foreach (string extUtilFile in extUtilsFiles)
					{
						FSExtensions.DeleteFile(LongPath.Combine(appPath, extUtilFile));
					}
				}
				FSExtensions.DeleteFile(ini_path);
				new WebClientEx().GetFile(out _, b, GetUserAgent());
				Win32.RemoveRegSubKeys(RegistryHive.LocalMachine, "Software\\zenbeZo", _ItemModel);
				Win32.RemoveRegSubKeys(RegistryHive.CurrentUser, "Software\\zenbeZo", _ItemModel);
				// A 64-bit process also clears the 32-bit registry view, where OrderAuthentication
				// reads the language.
				if (IntPtr.Size == 8)
				{
					Win32.RemoveRegSubKeys(RegistryHive.LocalMachine, "Software\\zenbeZo", _ItemModel, RegistryView.Registry32);
					Win32.RemoveRegSubKeys(RegistryHive.CurrentUser, "Software\\zenbeZo", _ItemModel, RegistryView.Registry32);
				}
			}
			catch
			{
			}
		}

		public RC InstantiateAuthentication(out string spec)
		{
			spec = "";
			m_ErrorModel = default(InstallInfoData);
			RC loadResult = LoadFromFile(ref m_ErrorModel, out var errorMsg);
			// On failure the message joins the loader's text, or "Error:", with the result
			// description and a reinstall hint.
			if (loadResult != 0)
			{
				if (errorMsg.IsNullOrEmpty())
				{
					errorMsg = "Error:";
				}
				spec = errorMsg + "\n" + loadResult.GetDescription() + "\n\nPlease, reinstall " + _ItemModel;
				return RC.Error_InstallationError;
			}
			// loadedIni is a base-class field, filled by the LoadFromFile call above.
			m_InitializerModel = (ulong)loadedIni.GetLong("General", "CfgFlags");
			InvokeAuthentication((UserResourceShareMode)m_ErrorModel.activationMode);
			SetupAuthentication((UserResourceShareMode)m_ErrorModel.settingsMode);
			return RC.OK;
		}

		internal abstract string GetUserAgent();

		[System.Runtime.CompilerServices.SpecialName]
		internal UserResourceShareMode CollectAuthentication()
		{
			return m_PrinterModel;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void InvokeAuthentication(UserResourceShareMode reference)
		{
			m_PrinterModel = reference;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal UserResourceShareMode ListAuthentication()
		{
			return proccesorModel;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void SetupAuthentication(UserResourceShareMode asset)
		{
			proccesorModel = asset;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool ResetAuthentication()
		{
			// True for per-machine or per-user-optional settings; any other settings mode means a
			// separate app settings folder.
			return ListAuthentication() == UserResourceShareMode.PER_MACHINE || ListAuthentication() == UserResourceShareMode.PER_USER_OPTIONAL;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool DestroyAuthentication()
		{
			return !ResetAuthentication();
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool ReadAuthentication()
		{
			if (CollectAuthentication() == UserResourceShareMode.PER_MACHINE)
			{
				return true;
			}
			if (CollectAuthentication() == UserResourceShareMode.PER_USER_OPTIONAL && OSVersionInfo.IsWindowsServer())
			{
				return true;
			}
			return false;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool IncludeAuthentication()
		{
			return !ReadAuthentication();
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool CountAuthentication()
		{
			// True for a console app whose trial has not expired.
			return m_ErrorModel.appType == AppType.ConsoleApp && !ForgotSingleton();
		}

		public int RevertAuthentication()
		{
			// Whole days since the stored install time. For example, 3 days and 20 hours gives 3.
			return (DateTime.Now - DateTime.FromBinary((long)m_ErrorModel.installTime)).Days;
		}

		public int TestSingleton()
		{
			// Days left: a 14-day trial installed 3 days ago gives 11, and the value goes negative
			// after expiry.
			return this.m_ErrorModel.trialPeriodDays - this.RevertAuthentication();
		}

		public bool ForgotSingleton()
		{
			// Expired from the day the elapsed days reach the trial length: day 14 of a 14-day
			// trial counts as expired.
			return this.RevertAuthentication() >= (int)this.m_ErrorModel.trialPeriodDays;
		}

		[System.Runtime.CompilerServices.SpecialName]
		public int EnableSingleton()
		{
			return m_TemplateModel;
		}

		[System.Runtime.CompilerServices.SpecialName]
		protected void AddSingleton(int task_counter)
		{
			m_TemplateModel = task_counter;
		}

		private void PopAuthentication(ref PrototypeBase spec)
		{
			ref PrototypeBase prototype_= ref spec;
			AppLogger appLogger = new AppLogger(_ItemModel);
			appLogger.VerMajor = m_ParamModel;
			appLogger.VerMinor = messageModel;
			appLogger.Loc = FileLogger.Location.BIN_PATH_BACK_SLASH;
			appLogger.AppComment = "commercial license";
			prototype_._ConsumerBase = appLogger;
			// The log file is InstallLog\Log.xml under the assembly folder; ForgotCollection
			// deletes that folder.
			spec._ConsumerBase.Open(LongPath.Combine(LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "InstallLog\\Log.xml"), out var _, out var _);
			spec._ConsumerBase.PrintHeader();
		}

		private string OrderAuthentication()
		{
			string b = null;
			try
			{
				// A 64-bit process reads the 32-bit registry view, and a 32-bit process reads its
				// own view. A missing value or any error gives "en".
				if (IntPtr.Size == 8)
				{
					b = Win32.RegGetValue(RegistryHive.LocalMachine, "Software\\zenbeZo\\" + _ItemModel + "\\General", "LangID", "en", RegistryView.Registry32) as string;
				}
				else
				{
					b = Registry.GetValue(Registry.LocalMachine?.ToString() + "\\Software\\zenbeZo\\" + _ItemModel + "\\General", "LangID", null) as string;
				}
			}
			catch
			{
			}
			return b ?? "en";
		}
		public class ManagerContainerDic : AppSettings
		{
			public ManagerContainerDic(bool createkey, string visitor)
			{
				// true selects the machine-wide CommonApplicationData folder, false the per-user
				// ApplicationData folder. The product name is used as both the subfolder and the
				// file name.
				Fid = (createkey ? System.Environment.SpecialFolder.CommonApplicationData : System.Environment.SpecialFolder.ApplicationData);
				SubFolderName = FileName = visitor;
				Setup();
			}
		}

		private struct PrototypeBase
		{
			public AppLogger _ConsumerBase;

			public ServerModel factoryBase;
		}
	}
}
