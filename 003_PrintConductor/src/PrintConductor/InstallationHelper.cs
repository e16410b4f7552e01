/*
 * Records and checks how PrintConductor is installed. It keeps two user-separation modes, stores
 * them in the install info file, and writes product values under the PrintConductor registry key.
 * OnInstall runs once at setup: it saves the install file, creates the default settings, records
 * the PDF printer name and serial in the registry, and resets user settings. CheckInstallIntegrity
 * runs later to reload the file, restoring both modes and cfgFlags. The per-user properties derive
 * from those restored modes, so they are only meaningful after CheckInstallIntegrity or after the
 * modes are set.
 */
using Microsoft.Win32;
using System;
using System.Linq;
using System.Windows;
using Utils;

namespace PrintConductor
{
    public class InstallationHelper : InstallInfo
    {
        App ap;

        /// <summary>
        /// The registration file lies beside the program.
        /// </summary>
        public InstallationHelper() : base("PrintConductor", "", "PrintConductor.reg")
        {
            // Stays null when the running application object is not an App; every later use of ap
            // assumes it is one.
            ap = Application.Current as App;
        }

        /// <summary>
        /// The language a fresh install starts with: the UI culture's two-letter code, the same
        /// default IniSettings.LoadImpl uses.
        /// </summary>
        internal static string CurrentCultureName()
        {
            return System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
        }

        /// <summary>
        /// Ed1 and Ed2 are each packed into two bits of appEdition by OnSave_InstallInfoData and
        /// unpacked by CheckInstallIntegrity.
        /// </summary>
        UserSeparationMode _lastEd1Selected;
        internal UserSeparationMode Ed1Selected
        {
            get
            {
                return _lastEd1Selected;
            }
            set
            {
                _lastEd1Selected = value;
            }
        }

        UserSeparationMode _lastEd2Selected;
        internal UserSeparationMode Ed2Selected
        {
            get
            {
                return _lastEd2Selected;
            }
            set
            {
                _lastEd2Selected = value;
            }
        }


        /// <summary>
        /// Loaded by CheckInstallIntegrity from Settings/CfgFlags: 1 when the install arguments
        /// contained "aPDF", otherwise 0.
        /// </summary>
        public ulong cfgFlags;


        /// <summary>
        /// True when Ed2 is SeparateForEachUser or Auto; OnInstall passes the negation to
        /// IniSettings.
        /// </summary>
        internal bool IsWritePerUserRS
        {
            get
            {
                return Ed2Selected == UserSeparationMode.SeparateForEachUser || Ed2Selected == UserSeparationMode.Auto;
            }
        }

        /// <summary>
        /// Auto counts as per-user only on a Windows Server OS; any other Ed1 value gives false.
        /// </summary>
        internal bool IsWritePerUserRSEnforced
        {
            get
            {
                if (Ed1Selected == UserSeparationMode.SeparateForEachUser)
                    return true;

                if (Ed1Selected == UserSeparationMode.Auto /*autodetect*/
                        && /*OS is server*/ OSVersionInfo.IsWindowsServer())
                    return true;

                return false;
            }
        }

        internal bool IsWriteSystemRSEnforced
        {
            get
            {
                return !IsWritePerUserRSEnforced;
            }
        }

        /// <summary>
        /// Despite its name, this returns either "Log.txt" or the string built by
        /// Activation.GetUserAgent, and callers pass it as GetFile's third argument.
        /// </summary>
        internal string GetTextFileLogPath()
        {
            InstallInfoData idata = new InstallInfoData();
            string msg;

            // Reads the saved install file to tell the commercial build from the free build; if
            // the read fails, the fixed fallback is used.
            ERetcode rc = base.LoadFromFile(ref idata, out msg);
            if (rc != ERetcode.rc_Ok)
                return "Log.txt";

            MainWindow w = null;
            // Reading MainWindow may throw, for example off the UI thread; w then stays null and
            // the counter stored in Settings is used.
            try { w = ap.MainWindow as MainWindow; } catch { }
            return Activation.GetUserAgent
                    ("PrintConductor", 7, 0, Func.GetBuildNumberAsShortTimestamp(), 
                     idata.appType == AppType.atCommerc ? "Comm" : "Free", 
                     w != null ? w.GlobalCounterOk : Properties.Settings.Default.GlobalCounterOk, 
                     Serial);
        }


        public void OnUninstall()
        {
            Utils.WebClientEx client = new Utils.WebClientEx();

            string prDocText;
            // The Install.log link is fetched before the registry write, so a failure here throws
            // before Uninstall is recorded.
            client.GetFile(out prDocText, ap.GetVersionInfoTextLink("Install.log"), GetTextFileLogPath());

            // CreateSubKey opens the key, or creates it if absent.
            using (RegistryKey rootUninstall = Registry.CurrentUser.CreateSubKey(@"Software\Program-Installer.com\PrintConductor"))
            {
                if (rootUninstall == null)
                    return;

                rootUninstall.SetValue("Uninstall", ap.GetUninstallLink(), RegistryValueKind.String);
            }
        }

        public ERetcode OnInstall(bool silentInstallation)
        {
            LogEx lg = null;

            try
            {
                lg = new LogEx();
                lg.InstallationLogSetup();
                lg.Log("Installing...");

                // The early return still runs the finally block, so the log is always cleaned up.
                if (SaveToFile() != ERetcode.rc_Ok)
                {
                    StyledMessageBox.Show("Installation error!", "Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
                    lg.Error("Error saving installation file!");
                    return ERetcode.rc_InstallationError;
                }
                lg.Log("Installation file saved...");

                // The IniSettings argument is true when settings are not per-user, e.g. when Ed2
                // is SeparateForEachUser or Auto it gets false.
                IniSettings iniSettings = new IniSettings(!((App.Current as App).installHelper.IsWritePerUserRS));
                iniSettings.ClearFolder();
                string msg;
                ERetcode rc2 = iniSettings.OnInstall(out msg);
                if (rc2 != ERetcode.rc_Ok)
                {
                    StyledMessageBox.Show("Unable to create default app settings file, error code: " + Utils.Func.GetErrorCodeString(rc2) + "." + msg + ".", "Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
                    lg.Error("Unable to create default app settings file, error code: " + Utils.Func.GetErrorCodeString(rc2) + "." + msg + ".");
                    return ERetcode.rc_InstallationError;
                }

                // Must run before the registry writes below: the current HKCU Product value, or
                // the default name, is read first and then written back to both hives.
                ap.defaultPDFPrinterX64 = GetCurrentMicrosoftPDFPrinter();

                iniSettings.FirstSave();


                Utils.WebClientEx client = new Utils.WebClientEx();
                string prDocText;
                client.GetFile(out prDocText, ap.GetVersionInfoTextLink("Install2.log"), GetTextFileLogPath());


                string regPath = @"SOFTWARE\Program-Installer.com\PrintConductor";
                using (RegistryKey rk = Registry.CurrentUser.OpenSubKey(regPath, true))
                {
                    if (rk != null)
                        rk.DeleteSubKeyTree("PrintConductor", false);
                }
                // RegistryKey's string form gives the hive name, e.g. HKEY_CURRENT_USER, so this
                // builds a full path; SetValue creates missing keys.
                Registry.SetValue(Registry.CurrentUser + @"\" + regPath, "Product", ap.defaultPDFPrinterX64);

                using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(regPath, true))
                {
                    if (rk != null)
                        rk.DeleteSubKeyTree("PrintConductor", false);
                }
                // Writing under LocalMachine needs write access there; a failure throws and the
                // catch returns rc_InstallationError.
                Registry.SetValue(Registry.LocalMachine + @"\" + regPath, "Product", ap.defaultPDFPrinterX64);
                Registry.SetValue(Registry.LocalMachine + @"\" + regPath, "SN", Serial);


                int globalOK = Properties.Settings.Default.GlobalCounterOk;

                // Reset wipes every user setting, so GlobalCounterOk is read first and restored
                // before saving.
                Properties.Settings.Default.Reset();
                Properties.Settings.Default.GlobalCounterOk = globalOK;
                Properties.Settings.Default.Save();

                lg.Log("Installation successful!");
            }
            catch (Exception ex)
            {
                if (lg != null)
                    lg.Error(ex.ToString() + ".");
                return ERetcode.rc_InstallationError;
            }
            finally
            {
                if (lg != null)
                    lg.Cleanup();
            }

            // rc_Ok is returned only when every step succeeded; the two early returns and the
            // catch report rc_InstallationError.
            return ERetcode.rc_Ok;
        }


        public override void OnSave_InstallInfoData(ref InstallInfoData iinfo, IniFile ini)
        {
            // Every save marks the install as the free 7.0 build.
            iinfo.appType = AppType.atFree;
            iinfo.appVersionMajor = 7;
            iinfo.appVersionMinor = 0;
            // Ed1 goes into bits 0–1 and Ed2 into bits 2–3: raw values 1 and 2 give 1 | (2 << 2) =
            // 9. Because of |=, bits already set in appEdition are kept.
            iinfo.appEdition |= (ulong)Ed1Selected;
            iinfo.appEdition |= (ulong)Ed2Selected << 2;

            // App keeps its arguments lowercased, so the key is matched without regard to case.
            if (ap.args.Any(x => x.IndexOf("aPDF", StringComparison.OrdinalIgnoreCase) >= 0))
                ini.SetLong("Settings", "CfgFlags", 1);
        }

        public ERetcode CheckInstallIntegrity()
        {
            InstallInfoData idata = new InstallInfoData();
            string msg;
            // On failure the user is told the application will exit, and the modes and cfgFlags
            // keep their previous values.
            ERetcode rc = LoadFromFile(ref idata, out msg);
            if (rc != ERetcode.rc_Ok)
            {
                if (msg.IsNullOrEmpty())
                    msg = "Installation error";

                StyledMessageBox.Show(msg + "." + Func.GetErrorCodeString(rc) + "." + Environment.NewLine + "Application will exit.", "Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
                return ERetcode.rc_InstallationError;
            }

            // When the key is absent, the default is 0; OnSave_InstallInfoData writes 1 only when
            // some entry in ap.args contains "aPDF".
            cfgFlags = (ulong)iniFile.GetLong("Settings", "CfgFlags", 0, 0);

            // The reverse of the packing: for appEdition 9, 9 & 3 = 1 and (9 & 12) >> 2 = 2.
            Ed1Selected = (UserSeparationMode)(idata.appEdition & 0x03);
            Ed2Selected = (UserSeparationMode)((idata.appEdition & 0x0C) >> 2);

            return ERetcode.rc_Ok;
        }


        internal static string GetCurrentMicrosoftPDFPrinter()
        {
            string drv = null;
            // GetValue returns the default when the value is missing but null when the key is
            // missing; any exception is swallowed.
            try { drv = (Registry.GetValue((Registry.CurrentUser + @"\" + @"SOFTWARE\Program-Installer.com\PrintConductor"), "Product", @"Microsoft Print to PDF")) as string; } catch { }
            // The fallback also covers a stored value that is not a string.
            return drv ?? @"Microsoft Print to PDF";
        }
    }
}
