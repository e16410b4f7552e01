/*
 * Maps the application's INI settings onto the main window, its print processor, its logger and
 * the App, and back again. Loading clears the store and reads a file or a string. LoadImpl then
 * copies each value, or its default, into those objects, and CopyToIni rebuilds the store from
 * them before Save writes the file. GetInstallTimeDefaultIni snapshots the live state, sends
 * defaults through the shared window into a second instance, reads them back, then restores the
 * window from the snapshot. FirstSave writes a two-key file whose RanFirstTime flag makes the next
 * Load pass loaded as false, and CreateUIFrom builds the settings dialog's property list from any
 * given IniFile.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;

using Utils;
using Utils.Controls;
using Utils.Localization;

using PrintCommon;
using Constants = PrintCommon.Constants;

using static Utils.Localization.T;

namespace PrintConductor
{
    public class IniSettings : AppSettings
    {
        /// <summary>
        /// Set lazily by LoadImpl from the App's main window unless an object initializer already
        /// set it, as GetInstallTimeDefaultIni does. CopyToIni and CreateUIFrom use it without a
        /// null check, so they depend on one of those having run first.
        /// </summary>
        MainWindow                              _window;
        App                                     _app;

        public IniSettings(bool forAllUsers)
        {
            _app                                = Application.Current as App;

            // Per-user settings live under the roaming ApplicationData folder; forAllUsers moves
            // them to the machine-wide CommonApplicationData folder.
            Fid                                 = forAllUsers ? Environment.SpecialFolder.CommonApplicationData : Environment.SpecialFolder.ApplicationData;
            FolderName                          = PrintCommon.Constants.AppName + ".0";

            Setup();
        }

        public bool Load(string from)
        {
            // Clearing first stops keys from an earlier load from surviving when the new text
            // lacks them.
            Clear();

            var loaded                          = LoadFromString(from);

            // LoadImpl runs even when parsing reports failure. With loaded false, an empty
            // skip-mask list gets the two built-in masks, and the communicator loader is told
            // nothing was loaded.
            LoadImpl(loaded);

            return loaded;
        }

        /// <summary>
        /// Re-reads the file without pushing its values into the window, for the settings dialog,
        /// which edits a copy and applies it only on OK.
        /// </summary>
        public bool Reload()
        {
            Clear();

            // Returns the file result as is. Unlike Load(), the RanFirstTime flag is not checked
            // and LoadImpl is not called, so the window keeps its current values.
            return LoadFromFile(FilePath);
        }

        public override bool Load()
        {
            Clear();

            bool loaded                         = LoadFromFile(FilePath);

            // optimization: do not load settings to the UI if App was launched first time and won't take care about settings anyway
            if (GetBool(PrintCommon.Constants.Sections.General, Constants.RanFirstTime, false))
                loaded                          = false;

            // Even with loaded forced to false, LoadImpl still reads whatever keys the file holds.
            // The flag only changes what LoadCommunicatorSetting receives and whether the built-in
            // skip masks are added. A file written by FirstSave always arrives here with loaded
            // false.
            LoadImpl(loaded);
            
            return loaded;
        }

        internal void LoadImpl(bool loaded)
        {
            // Resolved once; later calls reuse the same window.
            if (_window == null)
                _window                         = _app.MainWindow as MainWindow;

            // The processor sections are read before the General values, and only the communicator
            // loader receives the loaded flag.
            _window.printProcessor.LoadCommunicatorSetting(this, PrintCommon.Constants.Sections.Communicator, loaded);
            _window.printProcessor.LoadConvertSetting(this, PrintCommon.Constants.Sections.Converter);
            _window.printProcessor.LoadPrintSetting(this, PrintCommon.Constants.Sections.Printer);

            _window.newestPrinter               = GetBool(PrintCommon.Constants.Sections.Printer, Constants.NewestPrinter, false);

            _window.safePrintModeEnabled        = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.SafePrintMode, true);
            _window.checkForNewVersions         = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.CheckForNewVersions, false);
            _window.privacyMode                 = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.PrivacyMode, false);
            _window.enableProxy                 = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.EnableProxy, true);

            // The stored int is cast without a range check, so an unknown number becomes an
            // undefined StartWhen value rather than an error. A missing key gives 0.
            _window.toggleStartOnSystemBootState   = (MainWindow.StartWhen)(GetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ToggleStartOnSystemBoot, 0));

            _window.removePrintedItemsFromTheList   = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.RemoveFilesFromQueue, true);

            _window.restartOnError              = GetBool(PrintCommon.Constants.Sections.General, Constants.RestartOnError, false);
            _window.restartFaultlessSession     = GetBool(PrintCommon.Constants.Sections.General, Constants.RestartFaultlessSession, false);

            _window.forceWatchDirs              = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ForceWatchDirs, true);

            _window.log.UniqueContent     = GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.UniqueLog, true);

            // The same unchecked enum cast applies here, with 3 as the default when the key is
            // missing.
            _window.log.VerbosityLevel       = (Logger.Verbosity)GetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.VerboseLevel, 3);

            // A missing key falls back to the current UI culture's two-letter code, for example
            // "de" under a German UI. CreateUIFrom uses the same fallback.
            _app.language                           = GetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName);

            _window.reportServer                = GetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ReportServer, Constants.DefaultHTTPServer);

            // Whether a run starts with the print estimation report; no control sets it, only the INI.
            _window.showPrintEstimationDialog                  = GetBool(PrintCommon.Constants.Sections.Interface, Constants.ShowPrintEstimationDialog, false);

            // A non-empty list from the file replaces the window's list object itself, while an
            // empty or missing one clears the existing list in place. The two built-in masks are
            // added only when loaded is false, so a loaded file without masks leaves the window
            // with none.
            var skipMasks         = GetStringList(PrintCommon.Constants.Sections.General, Constants.SkipFilesMask);

            if (!skipMasks.IsNullOrEmpty())
                _window.skipFilesMask           = skipMasks;
            else
            {
                _window.skipFilesMask.Clear();
                if (loaded == false)
                {
                _window.skipFilesMask.Add(@"/thumb/");
                _window.skipFilesMask.Add(@"/small/");
            }
            }

            _window.printProcessor.LoadAdditionalSettings(this);
        }

        public IniSettings GetInstallTimeDefaultIni(MainWindow window = null)
        {
            // Takes a snapshot: the live window state is written into this instance and
            // serialized, so it can be restored after res.LoadImpl below overwrites the shared
            // window.
            CopyToIni();

            string fileContents             = ToString();

            // The new instance uses the machine-wide folder unless the installer runs from
            // temporary directories. The window argument may be null, in which case res.LoadImpl
            // finds the main window itself.
            var res                         = new IniSettings((Application.Current as App).installHelper.IsRunningFromTempDirs() == false) {_window = window};

            // The printer name and devmode are read from this instance's window, not from the
            // window argument. The devmode blob is written only when one exists.
            res.SetString(PrintCommon.Constants.Sections.Printer, Constants.DefaultPrinter, _window.printProcessor.settings.PrinterName);
            if (_window.printProcessor.settings.PrinterDevmode != null)
                res.SetBlob(PrintCommon.Constants.Sections.Printer, Constants.DefaultPrinterConfigOverride, _window.printProcessor.settings.PrinterDevmode);

            res.SetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, InstallationHelper.CurrentCultureName());
            // Pushes res, which holds only the printer and language keys, into the window with
            // loaded false. Every other field therefore takes its default, and the skip masks get
            // the built-in entries.
            res.LoadImpl(false);

            // CopyToIni clears res before writing, so the printer and language values set above
            // stay in res only as far as the window round trip carries them back.
            res.CopyToIni();

            // Restores this instance, the window and the App language from the snapshot. Without
            // this step, the live window would keep the install-time defaults.
            Clear();

            var loaded                      = LoadFromString(fileContents);

            LoadImpl(loaded);

            return res;
        }

        internal void CopyToIni()
        {
            // These two sections are not rebuilt by the writes below, so they are cloned before
            // Clear and merged back at the end.
            Utils.IniFile                   oldActions = Clone(PrintCommon.Constants.Sections.Actions);
            Utils.IniFile                   oldHttpHeaders = Clone(PrintCommon.Constants.Sections.HttpHeaders);
            // Clear drops every key not rewritten here. Keys such as RanFirstTime, System or
            // InternalWindow survive a save only if one of the processor save calls writes them.
            Clear();

            _window.printProcessor.SaveCommunicatorSetting(this, PrintCommon.Constants.Sections.Communicator);

            _window.printProcessor.SaveConvertSetting(this, PrintCommon.Constants.Sections.Converter);
            _window.printProcessor.SavePrintSetting(this, PrintCommon.Constants.Sections.Printer);
            SetBool(PrintCommon.Constants.Sections.Printer, Constants.NewestPrinter, _window.newestPrinter);

            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.SafePrintMode, _window.safePrintModeEnabled);
            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.CheckForNewVersions, _window.checkForNewVersions);
            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.PrivacyMode, _window.privacyMode);
            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.EnableProxy, _window.enableProxy);

            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.RemoveFilesFromQueue, _window.removePrintedItemsFromTheList);

            SetBool(PrintCommon.Constants.Sections.General, Constants.RestartOnError, _window.restartOnError);
            SetBool(PrintCommon.Constants.Sections.General, Constants.RestartFaultlessSession, _window.restartFaultlessSession);

            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ForceWatchDirs, _window.forceWatchDirs);

            SetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.UniqueLog, _window.log.UniqueContent);

            SetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ToggleStartOnSystemBoot, (int)_window.toggleStartOnSystemBootState);
            SetStringList(PrintCommon.Constants.Sections.General, Constants.SkipFilesMask, _window.skipFilesMask);
            SetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.VerboseLevel, (int)_window.log.VerbosityLevel);
            SetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, _app.language);
            SetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ReportServer, _window.reportServer);
            SetBool(PrintCommon.Constants.Sections.Interface, Constants.ShowPrintEstimationDialog, _window.showPrintEstimationDialog);

            _window.printProcessor.SaveAdditionalSettings(this);

            // Merged back after every other write, so these sections are present when Save writes
            // the file.
            Add(oldActions, true);
            Add(oldHttpHeaders, true);
        }

        public override bool Save()
        {
            // Save always rebuilds the store from the window first. Edits made directly to the
            // store are therefore lost, except those in the Actions and HttpHeaders sections.
            CopyToIni();

            return SaveToFile(FilePath);
        }

        public bool FirstSave()
        {
            // Clearing leaves the file with just the language and the first-run flag.
            Clear();

            // At install no settings were loaded yet, so the language is the installing user's
            // (as in GetInstallTimeDefaultIni).
            SetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, _app.language ?? InstallationHelper.CurrentCultureName());
            // Read by Load(): while this is true, loaded is forced to false there. CopyToIni does
            // not write this key itself.
            SetBool(PrintCommon.Constants.Sections.General, Constants.RanFirstTime, true);

            return SaveToFile(FilePath);
        }

        internal PropertyItemList CreateUIFrom(in Utils.IniFile from)
        {
            // Items are appended in display order: processor items, a Communicator separator,
            // extra processor items and printer settings, then the General options. Values come
            // from the given file, not from the window, so the dialog shows the copy being edited.
            var list                            = new PropertyItemList();

            _window.printProcessor.CreateUIFromIni(list, in from);

            // communication
            list.AddSeparator(PrintCommon.Constants.Sections.Communicator);
            _window.printProcessor.CreateUIFromIniAdditional(list, in from);
            _window.printProcessor.settings.FillPropertyList(list, in from, PrintCommon.Constants.Sections.Printer);

            // system
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.System, _("Show system (Windows debugger outputs) in the log"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.System, false));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.InternalWindow, _("Show logger window for real-time logging"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.InternalWindow, false));
            // This value is hard-coded to true rather than read from the file. The item is then
            // disabled and indented by four spaces.
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.Communicator, _("Show communicator messages in the log"), true);
            // The pattern match guards against the last item not being a BoolItem, in which case
            // it stays enabled and unindented.
            if (list.Last() is BoolItem boolItem)
            {
                boolItem.Enabled            = false;
                boolItem.Text               = "    " + boolItem.Text;
            }

            // Both list boxes get the processor's app task names as choices. The null-conditional
            // passes null when GetAppTaskNames returns null.
            list.AddListBox(null, PrintCommon.Constants.Sections.General, Constants.Actions, _("[localization:Actions] that may be launched when... Optional. Value format is: password|arguments|file|hidden yes no|foldersToWatch,to,read|default yes no|workDir [, ...]"), from.GetString(PrintCommon.Constants.Sections.General, Constants.Actions, Constants.DefaultActions), _window.printProcessor.GetAppTaskNames()?.ToList());
            list.AddListBox(null, PrintCommon.Constants.Sections.General, Constants.HttpHeaders, _("Optionally supply [localization:HTTP] headers to diagnose filters, or, for scripting. Value format is: HEADER|[,VALUE]. To clear header supply only HEADER|"), from.GetString(PrintCommon.Constants.Sections.General, Constants.HttpHeaders, Constants.DefaultHttpHeaders), _window.printProcessor.GetAppTaskNames()?.ToList());
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.UniqueLog, _("Tells to use this instance log, if it is already in use - redirects to a unique path"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.UniqueLog, true));
            list.AddFolderPicker(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.ReportServer, _("[localization:HTTP] [localization:server] to use for error and event reporting."), from.GetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ReportServer, Constants.DefaultHTTPServer), _window.Macro);
            list.AddTextEditorPicker(null, PrintCommon.Constants.Sections.General, Constants.SkipFilesMask, _("File masks to skip during printing - supports [localization:Wildcards]"), from.GetStringList(PrintCommon.Constants.Sections.General, Constants.SkipFilesMask));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.CheckForNewVersions, _("Check for new versions of PrintConductor via TXT (remote plain text file) or HTTP (remote website or server HTTP POST; cron child example supplied)"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.CheckForNewVersions, false));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.PrivacyMode, _("Increases your anonymity. After clearing the list of any content we can not longer identify who printed what"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.PrivacyMode, false));
            list.AddBool(null, PrintCommon.Constants.Sections.General, Constants.RestartOnError, _("Restarts printing when errors are detected"), from.GetBool(PrintCommon.Constants.Sections.General, Constants.RestartOnError, false));
            // Stored as an int with default 0, which matches the cast LoadImpl applies. The
            // choices are the localized names of StartWhen.
            list.AddListBox(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.ToggleStartOnSystemBoot,
                _("Toggle startup entry on printer enumeration, install, repair, uninstall. Auto (extended), or, quickly Start-at-login-once then Remove-from-autostart"),
                from.GetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ToggleStartOnSystemBoot, 0), 0, Utils.LocalizedEnums.NamesOf<MainWindow.StartWhen>(MainWindow.StartWhenToString));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.EnableProxy, _("Use Internet Explorer proxy settings for https connections"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.EnableProxy, true));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.ForceWatchDirs, _("Tells the application not to examine or use printer configuration file watch directories but use the list"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.ForceWatchDirs, true));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.RemoveFilesFromQueue, _("Clears printed and converted files from the printing queue. This also removes converted PDFs"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.RemoveFilesFromQueue, true));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.SafePrintMode, _("The default and the safest way to print. This mode allows a print application to use printer cache"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.SafePrintMode, true));
            // The default of 3 matches LoadImpl's, and the same enum cast is applied.
            list.AddEnum(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.VerboseLevel, _("Verbosity level of logging"), (Logger.Verbosity)from.GetInt(PrintCommon.Constants.Sections.General, PrintCommon.Constants.VerboseLevel, 3), Logger.Verbosity.Verbose, null);
            list.AddBool(null, PrintCommon.Constants.Sections.General, Constants.RestartFaultlessSession, _("Attempts to recover from print errors without an application restart"), from.GetBool(PrintCommon.Constants.Sections.General, Constants.RestartFaultlessSession, false));
            list.AddBool(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.DekstopIcons, _("Tells to create desktop icons. It's okay to mind not to alter user's desktop settings"), from.GetBool(PrintCommon.Constants.Sections.General, PrintCommon.Constants.DekstopIcons, true));

            List<Tuple<string, string>>         userOptions = new();
            // Each language tuple is reduced to a pair of its third and first items for the list
            // box options.
            Utils.Localization.T.GetLanguages("").ForEach(x => { userOptions.Add(new Tuple<string, string>(x.Item3, x.Item1)); });
            // Uses the same two-letter UI culture fallback as LoadImpl, so the dialog and the
            // loaded value agree when the key is missing.
            list.AddListBox(null, PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, _("Language of [person:translators]. If there are none supplied in this list then the Almighty Google Translate is the only way"), from.GetString(PrintCommon.Constants.Sections.General, PrintCommon.Constants.Language, Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName), null, userOptions);

            return list;
        }
    }
}
