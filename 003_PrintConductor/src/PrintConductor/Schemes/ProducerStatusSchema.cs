/*
 * Reads and writes the application's settings file and moves each value between the section/key
 * store inherited from AppSettings and the shared state reached through Application.Current cast
 * to IssuerStatusSchema. ConcatInstance copies stored values into that shared state, and
 * ValidateInstance does the reverse: it clears the store and rebuilds it from the shared state.
 * Save and SetupInstance therefore run ValidateInstance before they write or serialize. Each Load
 * variant clears the store, fills it from a file or a string, then calls ConcatInstance with the
 * load result, and that flag decides whether defaults replace missing values. QueryInstance
 * handles a missing or stale settings file, and RestartInstance builds the settings dialog pages
 * from a given IniFile.
 */
using PrintConductor.Classes;
using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Structs;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using static PrintConductor.Definitions.WriterStrategy;

namespace PrintConductor.Schemes
{
	/// <summary>
	/// Settings store whose sections and keys mirror the fields of the shared application object.
	/// The instance keeps no setting values of its own outside the inherited store.
	/// </summary>
	public class ProducerStatusSchema : AppSettings
	{
		/// <summary>
		/// Set once in the constructor from Application.Current. If the running application is not
		/// an IssuerStatusSchema this is null, and every later member that reaches shared state
		/// through it throws NullReferenceException.
		/// </summary>
		private IssuerStatusSchema _SingletonStrategy;

		/// <summary>
		/// isv picks the per-machine local profile folder when true and the roaming profile folder
		/// when false. The flag is passed in by callers, for example the value of
		/// _HelperStrategy.PushTag() in SetupInstance.
		/// </summary>
		public ProducerStatusSchema(bool isv)
		{
			// Captured before any Load call, because ConcatInstance and ValidateInstance both
			// dereference it without checking for null.
			this._SingletonStrategy = Application.Current as IssuerStatusSchema;
			// Fid selects the base special folder that the inherited FilePath and FolderPath are
			// built from.
			base.Fid = (isv ? Environment.SpecialFolder.LocalApplicationData : Environment.SpecialFolder.ApplicationData);
			// The same application name string serves as both the subfolder and the file name.
			base.SubFolderName = (base.FileName = "Print Conductor");
			// Setup runs after Fid, SubFolderName and FileName are assigned, so whatever it
			// derives from them sees the final values.
			this.Setup(null);
		}

		/// <summary>
		/// Loads settings from serialized text rather than from disk. SetupInstance uses the same
		/// pattern to restore a snapshot taken with ToString.
		/// </summary>
		public bool Load(string from)
		{
			// Clearing first keeps keys from an earlier load from surviving into the new one.
			base.Clear();
			// A false result still reaches ConcatInstance, which then fills the shared state with
			// defaults instead of keeping the previous values.
			bool flag = base.LoadFromString(from);
			// Pushes the freshly parsed values into the shared application state. The load flag
			// controls the default-only branches inside it.
			this.ConcatInstance(flag);
			return flag;
		}

		/// <summary>
		/// Loads the settings file at FilePath into the store, warns the user when the file was
		/// present but could not be parsed, and then pushes the result into shared state.
		/// </summary>
		public override bool Load()
		{
			base.Clear();
			// The result is false both when the file is absent and when it is corrupt. Only the
			// second case is expected to leave loadErrorDetails non-empty.
			bool flag = base.LoadFromFile(this.FilePath);
			// The message is shown only when the load failed and error details exist. A missing
			// file gives no dialog and simply falls through to defaults.
			if (!flag && !Utils.StringExtensions.IsNullOrEmpty((string)this.loadErrorDetails))
			{
				Utils.Win32.MsgBox(this.loadErrorDetails + "\n\n" + T._(string.Format("The settings file \"{0}\" of {1} was corrupted. The default settings have now been automatically applied.", this.FilePath, (object)"Print Conductor"), ""), T._("Alert", ""), 48u);
			}
			// Runs even after a failed load, so the shared state is always reset to a consistent
			// default set instead of keeping stale values.
			this.ConcatInstance(flag);
			return flag;
		}

		/// <summary>
		/// Reloads the file into the store only. Unlike Load, it does not call ConcatInstance, so
		/// the shared application state is left as it was.
		/// </summary>
		public bool PopInstance()
		{
			base.Clear();
			// Returns the raw load result; no dialog is shown and no defaults are applied here.
			return base.LoadFromFile(this.FilePath);
		}

		/// <summary>
		/// Copies every stored section into the fields of _SingletonStrategy and its
		/// _InvocationStrategy. isinit is the result of the preceding load. When it is false,
		/// several values are forced to defaults regardless of what the store holds: the print job
		/// name, the skip-file masks, the column layout and the Revert snapshot. ValidateInstance
		/// writes the same keys back, so a key added here normally needs a matching write there.
		/// </summary>
		internal void ConcatInstance(bool isinit)
		{
			// The General, Convert and Print sections are handed to m_DefinitionStrategy, which
			// reads them itself. Only the General reader receives isinit.
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.LoadCommunicatorSetting(this, "General", isinit);
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.LoadConvertSetting(this, "Convert");
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.LoadPrintSetting(this, "Print");
			// After a failed or fresh load the single print job name is replaced by the fixed
			// default from ReflectInstance, overriding whatever LoadPrintSetting just set.
			if (!isinit)
			{
				// Assigned after LoadPrintSetting so that this default is the value that finally
				// sticks.
				this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.ps.printJobName = ProducerStatusSchema.ReflectInstance();
			}
			// Fills m_ComparatorStrategy from the PrinterLoadBalancing section. Its Printers list
			// is read on the next line, so this call must come first.
			this._SingletonStrategy._InvocationStrategy.m_ComparatorStrategy.Get(this, "PrinterLoadBalancing", "");
			// Each (name, byte[]) pair in Printers becomes a (name, object) pair holding the same
			// byte array reference, and the resulting list is handed to
			// initializerStrategy.Assign. The conversion delegate is created once and cached in
			// DecoratorImporterDef._ExporterMethod, so later calls reuse it.
			this._SingletonStrategy._InvocationStrategy.initializerStrategy.Assign(null, Enumerable.ToList<Tuple<string, object>>(Enumerable.Select<Tuple<string, byte[]>, Tuple<string, object>>(this._SingletonStrategy._InvocationStrategy.m_ComparatorStrategy.Printers, ProducerStatusSchema.DecoratorImporterDef._ExporterMethod ?? (ProducerStatusSchema.DecoratorImporterDef._ExporterMethod = new Func<Tuple<string, byte[]>, Tuple<string, object>>(ProducerStatusSchema.DecoratorImporterDef.getterMethod.ResetModel)))));
			// Every Get call here passes a default that is used when the key is missing. The
			// trailing integer selects which value of a multi-value key is read, and 0 is the
			// first.
			this._SingletonStrategy._InvocationStrategy.managerStrategy = base.GetBool("FileList", "WriteRelativeFilePath", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_MessageStrategy = base.GetInt("FileList", "CodePage", -1, 0);
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.LoadFileInfoSetting(this, "FileInfo", this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.fileInfo);
			this._SingletonStrategy._QueueStrategy.LoadSetting(this, "Log");
			this._SingletonStrategy._InvocationStrategy._FactoryStrategy = base.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0);
			this._SingletonStrategy._InvocationStrategy.producerStrategy = base.GetBool("Interface", "AllowAdvancedPageRangeSyntax", false, 0);
			this._SingletonStrategy._InvocationStrategy.listenerStrategy = base.GetBool("Interface", "CheckForUpdates", true, 0);
			this._SingletonStrategy._InvocationStrategy.accountStrategy = base.GetBool("Interface", "ShowPrintEstimationDialog", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_PrototypeStrategy = base.GetBool("Interface", "ShowColorAndBWColumns", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_ServiceStrategy = base.GetBool("Interface", "PagesNumber_ExactButSlowly", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_MerchantStrategy = base.GetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", false, 0);
			this._SingletonStrategy._InvocationStrategy._VisitorStrategy = base.GetBool("Interface", "IncludeServicePagesToEstimationReport", true, 0);
			this._SingletonStrategy._InvocationStrategy._IssuerStrategy = base.GetBool("Interface", "ShowPageSizeSummary", false, 0);
			// Stored as a plain integer and cast straight to the enum. An out-of-range number
			// becomes an unnamed enum value without any error.
			this._SingletonStrategy._InvocationStrategy.roleImporter = (ExternalConnectionValues)base.GetInt("Interface", "ReportType", 0, 0);
			this._SingletonStrategy._InvocationStrategy.m_GlobalStrategy = base.GetBool("Interface", "AutoCreateDetailedReportFile", false, 0);
			this._SingletonStrategy._InvocationStrategy._TestsStrategy = base.GetString("Interface", "DetailedReportFolder", "", 0);
			this._SingletonStrategy._InvocationStrategy._StructStrategy = base.GetBool("Interface", "ShowPrintedInfoDialog", true, 0);
			this._SingletonStrategy._InvocationStrategy.m_ObserverStrategy = base.GetBool("Interface", "ShowPauseDialog", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_ServerStrategy = base.GetBool("Interface", "RemovePrintedItemsFromTheList", true, 0);
			this._SingletonStrategy._InvocationStrategy.workerStrategy = base.GetBool("Interface", "RestoreLastSession", false, 0);
			this._SingletonStrategy._InvocationStrategy.m_ClassStrategy = base.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0);
			// This flag is read by the List of Documents, not by the rest of the Interface
			// section, so it is set on m_SerializerStrategy directly.
			this._SingletonStrategy._InvocationStrategy.m_SerializerStrategy.UniqueContent = base.GetBool("Interface", "IsUniqueContent", true, 0);
			// The interface language lives on _SingletonStrategy itself rather than on
			// _InvocationStrategy, and falls back to "en".
			this._SingletonStrategy.m_ExporterStrategy = base.GetString("Interface", "Language", "en", 0);
			// The default keeps the %USERPROFILE% and %APPNAME% placeholders unexpanded.
			// RestartInstance passes the same literal as the default shown in the dialog.
			this._SingletonStrategy._InvocationStrategy._ConnectionStrategy = base.GetString("Interface", "DownloadsFolder", "%USERPROFILE%\\Downloads\\%APPNAME%", 0);
			this._SingletonStrategy._InvocationStrategy.m_ObjectStrategy = base.GetString("Interface", "UserName", null, 0);
			this._SingletonStrategy._InvocationStrategy.m_BridgeStrategy = base.GetString("Interface", "Password", null, 0);
			this._SingletonStrategy._InvocationStrategy.m_ProcessStrategy = base.GetStringList("Interface", "LoadFoldersAtStart", null);
			this._SingletonStrategy._InvocationStrategy.modelImporter = (AsyncResultType)base.GetInt("Interface", "StartButtonBehavior", 0, 0);
			this._SingletonStrategy._InvocationStrategy.m_ExceptionImporter = (TaskCompatibility)base.GetInt("Interface", "OpenMainWindowMode", 0, 0);
			this._SingletonStrategy._InvocationStrategy.m_RepositoryStrategy = base.GetBool("Interface", "SetOutlookDnDFilenameAsSubject", true, 0);
			this._SingletonStrategy._InvocationStrategy.m_RuleStrategy = base.GetBool("Interface", "CollectUsageMetrics", true, 0);
			// _MapperStrategy reads its own keys from the Interface section. A null third argument
			// is passed, matching the Set call in ValidateInstance.
			this._SingletonStrategy._InvocationStrategy._MapperStrategy.Get(this, "Interface", null);
			// A default of -1 is used here and matches the "None" choice (-1) offered for this key
			// in RestartInstance.
			this._SingletonStrategy._InvocationStrategy._IndexerStrategy = (RequestTrigger)base.GetInt("Interface", "AdditionalPane", -1, 0);
			// The SkipFilesMask list decides between keeping the stored masks and resetting to the
			// built-in ones.
			List<string> list = base.GetStringList("Interface", "SkipFilesMask", null);
			// A non-empty stored list replaces the field reference outright. Otherwise the
			// existing list object is cleared in place, so other holders of that reference see it
			// become empty.
			if (!EnumerableExtensions.IsNullOrEmpty<string>(list))
			{
				this._SingletonStrategy._InvocationStrategy.m_ParamsStrategy = list;
			}
			else
			{
				// The list is cleared before any defaults are added, so reloading never duplicates
				// entries.
				this._SingletonStrategy._InvocationStrategy.m_ParamsStrategy.Clear();
				// The three default masks are added only after a failed or fresh load. A valid
				// file whose mask list is empty keeps an empty list.
				if (!isinit)
				{
					// Splitting the newline-separated literal yields three masks, and each one is
					// appended through ExcludeInstance. RestartInstance offers the same literal as
					// the dialog default.
					Enumerable.ToList<string>("~$*.*\n*.db\ndesktop.ini".Split(new char[]
					{
						'\n'
					})).ForEach(new Action<string>(this.ExcludeInstance));
				}
			}
			this._SingletonStrategy._InvocationStrategy._StubStrategy = base.GetBool("Interface", "WaitUntilPrinterQueueIsEmpty", false, 0);
			this._SingletonStrategy._InvocationStrategy._PredicateStrategy = base.GetInt("Interface", "WaitBeforePrintingEachDocument", 0, 0);
			this._SingletonStrategy._InvocationStrategy._ConsumerStrategy = base.GetString("Interface", "AddDocumentsDialogInitialFolder", null, 0);
			// The same key holds two values: index 0 is the folder string read above and index 1
			// is a boolean. The AddFolderDialogInitialFolder pair below uses the same layout.
			this._SingletonStrategy._InvocationStrategy._SchemaStrategy = base.GetBool("Interface", "AddDocumentsDialogInitialFolder", true, 1);
			this._SingletonStrategy._InvocationStrategy.procStrategy = base.GetString("Interface", "AddFolderDialogInitialFolder", null, 0);
			this._SingletonStrategy._InvocationStrategy.m_MappingImporter = base.GetBool("Interface", "AddFolderDialogInitialFolder", true, 1);
			this._SingletonStrategy._InvocationStrategy._WrapperImporter = base.GetString("Interface", "LoadFileList_Folder", "", 0);
			this._SingletonStrategy._InvocationStrategy.m_StrategyImporter = base.GetString("Interface", "SaveFileList_Folder", "", 0);
			this._SingletonStrategy._InvocationStrategy.m_ImporterImporter = base.GetInt("Interface", "FileListTypeIndex", 1, 0);
			this._SingletonStrategy._InvocationStrategy._AuthenticationImporter.Clear();
			// Collects every Interface entry whose key starts with MRSF_. The list was cleared
			// just before, so entries from an earlier load do not pile up.
			List<string> stringEntriesList = base.GetStringEntriesList("Interface", "MRSF_", 0);
			if (stringEntriesList != null)
			{
				List<string> enumerator = stringEntriesList;
				foreach (string res in enumerator)
				{
					// Paths whose file no longer exists are dropped, so the saved list shrinks on
					// the next ValidateInstance.
					if (FSExtensions.FileExists(res))
					{
						this._SingletonStrategy._InvocationStrategy._AuthenticationImporter.Add(res);
					}
				}
			}
			// Column layout from ColumnConfiguration. m_RulesStrategy is passed to DefineMapping
			// alongside the key.
			this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy = Mapping.DefineMapping(this, "Interface", "ColumnConfiguration", this._SingletonStrategy._InvocationStrategy.m_RulesStrategy);
			// After a failed or fresh load, the stored layout is discarded and m_RulesStrategy is
			// used directly.
			if (!isinit)
			{
				// Assigns the m_RulesStrategy reference itself, not a copy, so later edits through
				// m_ContainerStrategy reach the same object.
				this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy = this._SingletonStrategy._InvocationStrategy.m_RulesStrategy;
			}
			// Read before CustomColumnConfiguration because the next step uses it to decide which
			// layout wins.
			this._SingletonStrategy._InvocationStrategy.m_ValStrategy = base.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0);
			this._SingletonStrategy._InvocationStrategy.annotationStrategy = Mapping.DefineMapping(this, "Interface", "CustomColumnConfiguration", null);
			// The custom layout overrides the one chosen above only when the flag is on and the
			// custom mapping is neither null nor empty. Example: flag true with an empty custom
			// mapping keeps the ColumnConfiguration layout.
			if (this._SingletonStrategy._InvocationStrategy.m_ValStrategy && !EnumerableExtensions.IsNullOrEmpty<Mapping>(this._SingletonStrategy._InvocationStrategy.annotationStrategy))
			{
				this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy = this._SingletonStrategy._InvocationStrategy.annotationStrategy;
			}
			this._SingletonStrategy._InvocationStrategy.m_PoolStrategy = base.GetBool("Interface", "CheckPrinterModelWhenChanging", false, 0);
			this._SingletonStrategy._InvocationStrategy.composerStrategy = base.GetBool("Interface", "Fd_CaseSensitive", false, 0);
			this._SingletonStrategy._InvocationStrategy._AdapterStrategy = base.GetBool("Interface", "Fd_UseWildcards", true, 0);
			// A missing key is expected to leave this as null, since no default list is supplied.
			this._SingletonStrategy._InvocationStrategy._CollectionStrategy = base.GetStringList("Interface", "Fd_FindHistory", null);
			this._SingletonStrategy._InvocationStrategy.databaseStrategy = base.GetIntList("Interface", "SeparateSettingsFields");
			// ViewLogWindow stores two numbers: index 0 defaults to 700 and index 1 defaults to
			// 500. ValidateInstance writes them back with a single SetFloats call in the same
			// order.
			this._SingletonStrategy._InvocationStrategy._StatusImporter = (double)base.GetFloat("Interface", "ViewLogWindow", new decimal(700), 0);
			this._SingletonStrategy._InvocationStrategy.methodImporter = (double)base.GetFloat("Interface", "ViewLogWindow", new decimal(500), 1);
			this._SingletonStrategy._InvocationStrategy._ValueImporter = base.GetInt("Interface", "GlobalCounterOk", 0, 0);
			this._SingletonStrategy._InvocationStrategy._AdvisorImporter = base.GetString("Interface", "CustomFileTypesFilter", "*.*", 0);
			WriterStrategy writerStrategy = this._SingletonStrategy._InvocationStrategy;
			// A missing key yields default(DateTime) rather than null because that is the default
			// passed in.
			DateTime? dateTime = base.GetDateTime("Interface", "CheckNewVerDate", new DateTime?(default(DateTime)), 0);
			// Collapses a nullable result into a plain DateTime, using default(DateTime) when no
			// value is present.
			writerStrategy.mockStrategy = (dateTime.HasValue ? dateTime.GetValueOrDefault() : default(DateTime));
			this._SingletonStrategy._InvocationStrategy._TagImporter = base.GetInt("Interface", "AdviceIdx", 0, 0);
			// The settings dialog keeps its own section, separate from Interface.
			string SectionName = "Interface.SettingsDialog";
			// Both values are read from the same Window key: index 0 goes to _InterpreterImporter
			// and index 1 to singletonImporter, each defaulting to 630.
			this._SingletonStrategy._InvocationStrategy._InterpreterImporter = (double)base.GetFloat(SectionName, "Window", new decimal(630), 0);
			this._SingletonStrategy._InvocationStrategy.singletonImporter = (double)base.GetFloat(SectionName, "Window", new decimal(630), 1);
			this._SingletonStrategy._InvocationStrategy._RegImporter = base.GetInt(SectionName, "TabIndex", 0, 0);
			this._SingletonStrategy._InvocationStrategy._InstanceImporter.Get(this, SectionName);
			// Runs after all Interface values are in place, so whatever LoadAdditionalSettings
			// reads sees the values loaded above.
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.LoadAdditionalSettings(this);
			// The Revert section is kept only when the load succeeded and the section exists.
			// _PrinterStrategy is reset through IniFile_Extender.Cleared and then filled from this
			// store's Revert section.
			if (isinit && base.SectionExists("Revert"))
			{
				(this._SingletonStrategy._InvocationStrategy._PrinterStrategy = IniFile_Extender.Cleared(this._SingletonStrategy._InvocationStrategy._PrinterStrategy)).Add(this, "Revert", true);
				return;
			}
			// Reached after a failed load or when no Revert section exists. A null value here
			// makes ValidateInstance skip re-adding the section.
			this._SingletonStrategy._InvocationStrategy._PrinterStrategy = null;
		}

		/// <summary>
		/// Builds and returns a new settings object that holds the shared state's values with
		/// defaults, while keeping the current printer name, devmode and install-time entries, and
		/// then restores the shared state from a snapshot of this instance. Order matters: the new
		/// object's ConcatInstance overwrites shared state, so this instance is serialized first
		/// and reloaded at the end.
		/// </summary>
		public ProducerStatusSchema SetupInstance()
		{
			// Brings the store up to date with the shared state before it is snapshotted.
			this.ValidateInstance();
			// Text snapshot of the current settings, used below to undo the changes the new object
			// makes to shared state.
			string text = this.ToString();
			// The new object's folder choice comes from _HelperStrategy.PushTag().
			ProducerStatusSchema producerStatusSchema = new ProducerStatusSchema((Application.Current as IssuerStatusSchema)._HelperStrategy.PushTag());
			// Carries over the currently selected printer into the otherwise near-empty new store.
			producerStatusSchema.SetString("Print", "PrinterName", this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.ps.PrinterName, 0);
			// The raw devmode bytes are written only when present, so a null devmode leaves no
			// PrinterRawDevmode key.
			byte[] devmode = this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.ps.Devmode;
			if (devmode != null)
			{
				producerStatusSchema.SetBlob("Print", "PrinterRawDevmode", devmode);
			}
			// Copies three Interface values from the Install section of loadedIni, so the new
			// object starts from install-time choices rather than the user's current ones.
			producerStatusSchema.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "CheckForUpdates");
			producerStatusSchema.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "Language");
			producerStatusSchema.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "CollectUsageMetrics");
			// The PDF helper list holds three HelperId values cast from integers and stored by
			// their enum names. QueryInstance writes the same list, and RestartInstance shows it
			// as the default text.
			producerStatusSchema.SetStringList("Convert", "SetHelper_Pdf_Pdf", new PoolWrapperStructBuilder<string>(new string[]
			{
				((HelperId)30).ToString(),
				((HelperId)31).ToString(),
				((HelperId)37).ToString()
			}));
			// A one-item exclude mask list for the General section.
			producerStatusSchema.SetStringList("General", "ExtractExcludeMask", new ProcessImporter<string>("*.xml"));
			// isinit false forces default masks, job name and column layout into shared state.
			// This overwrites the live values that the snapshot above preserved.
			producerStatusSchema.ConcatInstance(false);
			// Rebuilds the new object's store from that default-filled shared state, so what it
			// returns is a complete settings set.
			producerStatusSchema.ValidateInstance();
			// This instance is now cleared and reparsed from the snapshot taken at the start.
			base.Clear();
			// The load flag from reparsing the snapshot is passed on to ConcatInstance below.
			bool flag = base.LoadFromString(text);
			// Restores the shared state that the new object's ConcatInstance replaced. Without
			// this, the live session would keep the default values.
			this.ConcatInstance(flag);
			return producerStatusSchema;
		}

		/// <summary>
		/// Lightweight startup read: loads the file and applies only the communicator settings, the
		/// single-instance flag, the window-open mode and the column layout. The store is not
		/// cleared first.
		/// </summary>
		public void InstantiateInstance(PublisherStrategy first)
		{
			// The load happens inside the argument list, so the General reader receives the load
			// result before any Interface key below is read.
			first.LoadCommunicatorSetting(this, "General", base.LoadFromFile(this.FilePath));
			this._SingletonStrategy._InvocationStrategy._FactoryStrategy = base.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0);
			this._SingletonStrategy._InvocationStrategy.m_ExceptionImporter = (TaskCompatibility)base.GetInt("Interface", "OpenMainWindowMode", 0, 0);
			// When custom columns are enabled, the custom mapping is used, falling back to
			// ColumnConfiguration only when the custom mapping is null. An empty custom mapping is
			// kept as is.
			this._SingletonStrategy._InvocationStrategy.m_ValStrategy = base.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0);
			if (this._SingletonStrategy._InvocationStrategy.m_ValStrategy)
			{
				this._SingletonStrategy._InvocationStrategy.annotationStrategy = Mapping.DefineMapping(this, "Interface", "CustomColumnConfiguration", null);
				// Unlike ConcatInstance, this does not check for an empty custom mapping; only
				// null triggers the fallback.
				this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy = (this._SingletonStrategy._InvocationStrategy.annotationStrategy ?? Mapping.DefineMapping(this, "Interface", "ColumnConfiguration", this._SingletonStrategy._InvocationStrategy.m_RulesStrategy));
				return;
			}
			// Without custom columns, annotationStrategy is left unchanged and only
			// ColumnConfiguration is applied.
			this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy = Mapping.DefineMapping(this, "Interface", "ColumnConfiguration", this._SingletonStrategy._InvocationStrategy.m_RulesStrategy);
		}

		/// <summary>
		/// Rebuilds the whole store from the shared application state and is the write counterpart
		/// of ConcatInstance. Values that do not come from shared state are saved before the store
		/// is cleared and restored afterwards. These are the EditOper_ and PostPrint_ sections, the
		/// command history and the DbgWindow size.
		/// </summary>
		internal void ValidateInstance()
		{
			// Keeps entries whose names start with EditOper_ and PostPrint_. They have no
			// shared-state field, so without this copy Clear would drop them.
			IniFile iniFile = base.Clone("EditOper_");
			IniFile iniFile2 = base.Clone("PostPrint_");
			List<string> history = base.GetStringList("Interface", "History", null);
			// The two DbgWindow values, index 0 defaulting to 500 and index 1 to 350, are held
			// here for the case where the window that normally supplies them is unavailable.
			int num = base.GetInt("Interface", "DbgWindow", 500, 0);
			int num2 = base.GetInt("Interface", "DbgWindow", 350, 1);
			// From here on every key is rewritten, so any key not set below, or restored from the
			// copies above, is lost on save.
			base.Clear();
			// The General, Convert and Print sections are written by m_DefinitionStrategy,
			// mirroring the loaders that ConcatInstance calls.
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.SaveCommunicatorSetting(this, "General");
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.SaveConvertSetting(this, "Convert");
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.SavePrintSetting(this, "Print");
			// The Set call writes back what the Get call in ConcatInstance read, using the same
			// section name.
			this._SingletonStrategy._InvocationStrategy.m_ComparatorStrategy.Set(this, "PrinterLoadBalancing", "");
			base.SetBool("FileList", "WriteRelativeFilePath", this._SingletonStrategy._InvocationStrategy.managerStrategy, 0);
			base.SetInt("FileList", "CodePage", this._SingletonStrategy._InvocationStrategy.m_MessageStrategy, 0, null);
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.SaveFileInfoSetting(this, "FileInfo");
			this._SingletonStrategy._QueueStrategy.SaveSetting(this, "Log");
			base.SetBool("Interface", "AllowOnly1CopyOfAppAtATime", this._SingletonStrategy._InvocationStrategy._FactoryStrategy, 0);
			base.SetBool("Interface", "AllowAdvancedPageRangeSyntax", this._SingletonStrategy._InvocationStrategy.producerStrategy, 0);
			base.SetBool("Interface", "CheckForUpdates", this._SingletonStrategy._InvocationStrategy.listenerStrategy, 0);
			base.SetBool("Interface", "ShowPrintEstimationDialog", this._SingletonStrategy._InvocationStrategy.accountStrategy, 0);
			base.SetBool("Interface", "ShowColorAndBWColumns", this._SingletonStrategy._InvocationStrategy.m_PrototypeStrategy, 0);
			base.SetBool("Interface", "PagesNumber_ExactButSlowly", this._SingletonStrategy._InvocationStrategy.m_ServiceStrategy, 0);
			base.SetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", this._SingletonStrategy._InvocationStrategy.m_MerchantStrategy, 0);
			base.SetBool("Interface", "IncludeServicePagesToEstimationReport", this._SingletonStrategy._InvocationStrategy._VisitorStrategy, 0);
			base.SetBool("Interface", "ShowPageSizeSummary", this._SingletonStrategy._InvocationStrategy._IssuerStrategy, 0);
			base.SetInt("Interface", "ReportType", (int)this._SingletonStrategy._InvocationStrategy.roleImporter, 0, null);
			base.SetBool("Interface", "AutoCreateDetailedReportFile", this._SingletonStrategy._InvocationStrategy.m_GlobalStrategy, 0);
			base.SetString("Interface", "DetailedReportFolder", this._SingletonStrategy._InvocationStrategy._TestsStrategy, 0);
			base.SetBool("Interface", "ShowPrintedInfoDialog", this._SingletonStrategy._InvocationStrategy._StructStrategy, 0);
			base.SetBool("Interface", "ShowPauseDialog", this._SingletonStrategy._InvocationStrategy.m_ObserverStrategy, 0);
			base.SetBool("Interface", "RemovePrintedItemsFromTheList", this._SingletonStrategy._InvocationStrategy.m_ServerStrategy, 0);
			base.SetBool("Interface", "RestoreLastSession", this._SingletonStrategy._InvocationStrategy.workerStrategy, 0);
			base.SetBool("Interface", "ShowRestoreLastSessionDialog", this._SingletonStrategy._InvocationStrategy.m_ClassStrategy, 0);
			base.SetBool("Interface", "IsUniqueContent", this._SingletonStrategy._InvocationStrategy.m_SerializerStrategy.UniqueContent, 0);
			// Writes the skip masks; after a failed load these are the three built-in defaults
			// that ConcatInstance added.
			base.SetStringList("Interface", "SkipFilesMask", this._SingletonStrategy._InvocationStrategy.m_ParamsStrategy);
			base.SetString("Interface", "Language", this._SingletonStrategy.m_ExporterStrategy, 0);
			base.SetString("Interface", "DownloadsFolder", this._SingletonStrategy._InvocationStrategy._ConnectionStrategy, 0);
			base.SetString("Interface", "UserName", this._SingletonStrategy._InvocationStrategy.m_ObjectStrategy, 0);
			base.SetString("Interface", "Password", this._SingletonStrategy._InvocationStrategy.m_BridgeStrategy, 0);
			base.SetStringList("Interface", "LoadFoldersAtStart", this._SingletonStrategy._InvocationStrategy.m_ProcessStrategy);
			base.SetInt("Interface", "StartButtonBehavior", (int)this._SingletonStrategy._InvocationStrategy.modelImporter, 0, null);
			base.SetInt("Interface", "OpenMainWindowMode", (int)this._SingletonStrategy._InvocationStrategy.m_ExceptionImporter, 0, null);
			base.SetBool("Interface", "SetOutlookDnDFilenameAsSubject", this._SingletonStrategy._InvocationStrategy.m_RepositoryStrategy, 0);
			base.SetBool("Interface", "CollectUsageMetrics", this._SingletonStrategy._InvocationStrategy.m_RuleStrategy, 0);
			// Mirror of _MapperStrategy.Get in ConcatInstance, using the same section and null
			// argument.
			this._SingletonStrategy._InvocationStrategy._MapperStrategy.Set(this, "Interface", null);
			base.SetInt("Interface", "AdditionalPane", (int)this._SingletonStrategy._InvocationStrategy._IndexerStrategy, 0, null);
			base.SetBool("Interface", "WaitUntilPrinterQueueIsEmpty", this._SingletonStrategy._InvocationStrategy._StubStrategy, 0);
			base.SetInt("Interface", "WaitBeforePrintingEachDocument", this._SingletonStrategy._InvocationStrategy._PredicateStrategy, 0, null);
			base.SetString("Interface", "AddDocumentsDialogInitialFolder", this._SingletonStrategy._InvocationStrategy._ConsumerStrategy, 0);
			base.SetBool("Interface", "AddDocumentsDialogInitialFolder", this._SingletonStrategy._InvocationStrategy._SchemaStrategy, 1);
			base.SetString("Interface", "AddFolderDialogInitialFolder", this._SingletonStrategy._InvocationStrategy.procStrategy, 0);
			base.SetBool("Interface", "AddFolderDialogInitialFolder", this._SingletonStrategy._InvocationStrategy.m_MappingImporter, 1);
			base.SetString("Interface", "LoadFileList_Folder", this._SingletonStrategy._InvocationStrategy._WrapperImporter, 0);
			base.SetString("Interface", "SaveFileList_Folder", this._SingletonStrategy._InvocationStrategy.m_StrategyImporter, 0);
			base.SetInt("Interface", "FileListTypeIndex", this._SingletonStrategy._InvocationStrategy.m_ImporterImporter, 0, null);
			// Writes each remembered path as its own MRSF_-prefixed entry. ConcatInstance reads
			// them back with GetStringEntriesList and drops missing files.
			base.SetStringEntriesList(this._SingletonStrategy._InvocationStrategy._AuthenticationImporter, "Interface", "MRSF_", 0);
			base.SetBool("Interface", "LoadCustomColumnConfiguration", this._SingletonStrategy._InvocationStrategy.m_ValStrategy, 0);
			// The custom column layout is written only when one exists, so a null mapping leaves
			// no CustomColumnConfiguration key.
			Mapping mapping = this._SingletonStrategy._InvocationStrategy.annotationStrategy;
			if (mapping != null)
			{
				Mapping.PopMapping(this, "Interface", "CustomColumnConfiguration", this._SingletonStrategy._InvocationStrategy.annotationStrategy);
			}
			// The active layout is saved as ColumnConfiguration. This may be the custom layout
			// when ConcatInstance chose it, so the two keys can end up identical.
			Mapping.PopMapping(this, "Interface", "ColumnConfiguration", this._SingletonStrategy._InvocationStrategy.m_ContainerStrategy);
			base.SetBool("Interface", "CheckPrinterModelWhenChanging", this._SingletonStrategy._InvocationStrategy.m_PoolStrategy, 0);
			base.SetBool("Interface", "Fd_CaseSensitive", this._SingletonStrategy._InvocationStrategy.composerStrategy, 0);
			base.SetBool("Interface", "Fd_UseWildcards", this._SingletonStrategy._InvocationStrategy._AdapterStrategy, 0);
			base.SetStringList("Interface", "Fd_FindHistory", this._SingletonStrategy._InvocationStrategy._CollectionStrategy);
			base.SetIntList("Interface", "SeparateSettingsFields", this._SingletonStrategy._InvocationStrategy.databaseStrategy);
			// One call writes both ViewLogWindow values, index 0 then index 1, matching the two
			// indexed reads in ConcatInstance.
			base.SetFloats("Interface", "ViewLogWindow", new decimal[]
			{
				(decimal)this._SingletonStrategy._InvocationStrategy._StatusImporter,
				(decimal)this._SingletonStrategy._InvocationStrategy.methodImporter
			});
			// Window properties are read only on the UI thread. From any other thread the History,
			// DbgWindow and MainWindow keys are not written at all, since the store was already
			// cleared above.
			if (Application.Current.Dispatcher.CheckAccess())
			{
				// Skipped when the main window is not an Advisor, in which case the same three
				// groups of keys are also left out.
				Advisor mainWindow = this._SingletonStrategy.MainWindow as Advisor;
				if (mainWindow != null)
				{
					// When _Authentication is present, History and the DbgWindow size come from
					// the live controls. Otherwise the values saved before Clear are written back.
					if (mainWindow._Authentication != null)
					{
						int num3 = 0;
						// Each combo item is cast to string and written at the next index, 0, 1, 2
						// and so on. A non-string item would throw InvalidCastException.
						foreach (string item in (IEnumerable)mainWindow._Authentication.cmd.Items)
						{
							base.SetString("Interface", "History", item, num3++);
						}
						// Adding 0.5 before truncating rounds a positive size to the nearest
						// integer. Example: 799.6 becomes 800.1, which truncates to 800.
						base.SetInt("Interface", "DbgWindow", (int)(mainWindow._Model.Width + 0.5), 0, null);
						base.SetInt("Interface", "DbgWindow", (int)(mainWindow._Model.Height + 0.5), 1, null);
					}
					else
					{
						// An empty or null saved history is not written, so no History key appears
						// in that case.
						if (!EnumerableExtensions.IsNullOrEmpty<string>(history))
						{
							base.SetStringList("Interface", "History", history);
						}
						// Restores the pre-Clear values, or the 500 and 350 defaults when the key
						// was missing.
						base.SetInt("Interface", "DbgWindow", num, 0, null);
						base.SetInt("Interface", "DbgWindow", num2, 1, null);
					}
					// Main window bounds are stored as four numbers in the order Left, Top, Width,
					// Height.
					base.SetFloats("Interface", "MainWindow", new decimal[]
					{
						(decimal)mainWindow.Left,
						(decimal)mainWindow.Top,
						(decimal)mainWindow.Width,
						(decimal)mainWindow.Height
					});
				}
			}
			// The remaining Interface values are written after the window block whatever the
			// thread, because they come from shared state rather than from controls.
			base.SetInt("Interface", "GlobalCounterOk", this._SingletonStrategy._InvocationStrategy._ValueImporter, 0, null);
			base.SetString("Interface", "CustomFileTypesFilter", this._SingletonStrategy._InvocationStrategy._AdvisorImporter, 0);
			// Always written, even when the value is still default(DateTime) because no check date
			// was ever loaded.
			base.SetDateTime("Interface", "CheckNewVerDate", new DateTime?(this._SingletonStrategy._InvocationStrategy.mockStrategy), 0);
			base.SetInt("Interface", "AdviceIdx", this._SingletonStrategy._InvocationStrategy._TagImporter, 0, null);
			string text = "Interface.SettingsDialog";
			base.SetFloats(text, "Window", new decimal[]
			{
				(decimal)this._SingletonStrategy._InvocationStrategy._InterpreterImporter,
				(decimal)this._SingletonStrategy._InvocationStrategy.singletonImporter
			});
			base.SetInt(text, "TabIndex", this._SingletonStrategy._InvocationStrategy._RegImporter, 0, null);
			this._SingletonStrategy._InvocationStrategy._InstanceImporter.Set(this, text);
			this._SingletonStrategy._InvocationStrategy.m_DefinitionStrategy.SaveAdditionalSettings(this);
			// The Revert section is re-added only when ConcatInstance kept one; a null value means
			// the saved file will have no Revert section.
			if (this._SingletonStrategy._InvocationStrategy._PrinterStrategy != null)
			{
				base.Add(this._SingletonStrategy._InvocationStrategy._PrinterStrategy, true);
			}
			// A fixed two-number ProductVersion entry is stamped into the PC section on every
			// rebuild.
			base.SetInts("PC", "ProductVersion", new int[]
			{
				11,
				0
			});
			// The cloned EditOper_ and PostPrint_ entries are merged back last, after every other
			// key has been written.
			base.Add(iniFile, true);
			base.Add(iniFile2, true);
		}

		/// <summary>
		/// Writes the current shared state to disk. ValidateInstance must run first, because the
		/// store may be out of date with the shared state.
		/// </summary>
		public override bool Save()
		{
			// Without this call the file would hold whatever was last loaded rather than the
			// current settings.
			this.ValidateInstance();
			return base.SaveToFile(this.FilePath);
		}

		/// <summary>
		/// Prepares the settings file when InsertInstance reports it is missing or older than the
		/// install time. If the flag m_IdentifierImporter is set, it only logs. Otherwise it
		/// imports a file from m_CallbackImporter if one exists and can be copied, and failing
		/// both, writes a fresh default file.
		/// </summary>
		internal void QueryInstance()
		{
			// Nothing happens when InsertInstance returns false, that is, when the file exists and
			// is not older than the install time.
			if (this.InsertInstance())
			{
				// With this flag set, the existing file is left in place and only a warning is
				// logged.
				if (this._SingletonStrategy._HelperStrategy.m_IdentifierImporter)
				{
					this._SingletonStrategy._QueueStrategy.Warning("Previous installation settings have been saved");
					return;
				}
				// The file at m_CallbackImporter is copied over FilePath. The import counts only
				// when the source exists and the logged copy succeeds; otherwise execution falls
				// through to writing defaults.
				if (FSExtensions.FileExists(this._SingletonStrategy._HelperStrategy.m_CallbackImporter) && FSExtensions.CopyFile_Logged(this._SingletonStrategy._HelperStrategy.m_CallbackImporter, this.FilePath, FSExtensions.CopyFileMode.plain, this._SingletonStrategy._QueueStrategy, null))
				{
					this._SingletonStrategy._QueueStrategy.Warning("Settings was imported from: \"" + this._SingletonStrategy._HelperStrategy.m_CallbackImporter + "\"");
					return;
				}
				// An empty store makes every Get in ConcatInstance return its default, and isinit
				// false also applies the default-only branches.
				base.Clear();
				// Note that this overwrites the live shared state with defaults, not only the
				// file.
				this.ConcatInstance(false);
				// Turns those defaults back into a complete store before install-time values are
				// layered on top.
				this.ValidateInstance();
				// The first four entries are copied from the Install section of loadedIni.
				base.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "CheckForUpdates");
				base.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "Language");
				base.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "Interface", "CollectUsageMetrics");
				base.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Install", "General", "UseCopyOfTheSourceFile");
				// GlobalCounterOk is copied from loadedIni's Interface section, not from its
				// Install section like the lines above.
				base.CopyEntryFrom(this._SingletonStrategy._HelperStrategy.loadedIni, "Interface", "Interface", "GlobalCounterOk");
				// Same three-helper PDF list and exclude mask that SetupInstance writes into a new
				// settings object.
				base.SetStringList("Convert", "SetHelper_Pdf_Pdf", new PoolWrapperStructBuilder<string>(new string[]
				{
					((HelperId)30).ToString(),
					((HelperId)31).ToString(),
					((HelperId)37).ToString()
				}));
				base.SetStringList("General", "ExtractExcludeMask", new ProcessImporter<string>("*.xml"));
				// The save result is ignored; a failed write leaves the defaults only in memory.
				base.SaveToFile(this.FilePath);
			}
		}

		/// <summary>
		/// Fixed default name for the single print job. ConcatInstance applies it after a failed
		/// load, and the dialog offers it as the default value; RestartInstance also passes the
		/// same literal directly.
		/// </summary>
		internal static string ReflectInstance()
		{
			return "Print Conductor's single print job";
		}

		/// <summary>
		/// Builds the settings dialog: every page is a PropertyItemList filled from the values in
		/// from and attached to a tree node under pool. ConfigMethod holds the list being filled,
		/// and AwakeModel attaches it under a titled node and starts a new list, so items added
		/// between two AwakeModel calls form one page. It returns early, adding nothing, when the
		/// application object is not an IssuerStatusSchema.
		/// </summary>
		public static void RestartInstance(in IniFile from, Window ivk, PrEdNode pool, bool iscounter2)
		{
			// The helper carries the current page list plus the values that the OnChange handler
			// and the macro-picker callback need later.
			ProducerStatusSchema.ConfigMethod configMethod = new ProducerStatusSchema.ConfigMethod();
			// Unlike the constructor, this method checks the cast and returns instead of failing.
			IssuerStatusSchema issuerStatusSchema = Application.Current as IssuerStatusSchema;
			if (issuerStatusSchema == null)
			{
				return;
			}
			// Start with an empty page list.
			configMethod.taskMethod = new PropertyItemList();
			string text = T._("File info", "");
			// Called while the list is still empty, so this only creates the top-level Document
			// node and returns it as the parent for the pages below.
			PrEdNode prEdNode = configMethod.AwakeModel(T._("Document", ""), pool);
			// The default threshold is new decimal(3,0,0,false,1), which is 3 scaled by one
			// decimal place, or 0.3. The editor allows 0 to 100 in steps of 1 and formats the
			// value with a percent sign.
			ItemBase itemBase = configMethod.taskMethod.AddFloatUpDown(text, "FileInfo", "ColorPage_PixelThreshold", T._("Min pixels quantity threshold", ""), from.GetFloat("FileInfo", "ColorPage_PixelThreshold", new decimal(3, 0, 0, false, 1), 0), new decimal?(new decimal(3, 0, 0, false, 1)), 0m, new decimal(100), 1m, "{0}%");
			itemBase.HelpTooltip = T._("Set the minimal number of pixels per page as a tolerance threshold to determine whether a page is colored or black and white (grayscale)", "");
			itemBase = configMethod.taskMethod.AddFloatUpDown(text, "FileInfo", "ColorPage_ChannelThreshold", T._("Min channels difference threshold", ""), from.GetFloat("FileInfo", "ColorPage_ChannelThreshold", new decimal(6), 0), new decimal?(new decimal(6)), 0m, new decimal(100), 1m, "{0}%");
			itemBase.HelpTooltip = T._("Set the minimal difference of R, G, and B channels' values as a tolerance threshold to determine whether a page is colored or black and white (grayscale)", "");
			// Attaches the two FileInfo items under a page titled "File loading parameters" and
			// keeps that node as the parent for the loading subpages. When the Document node is
			// null, nothing is attached and prEdNode2 is null too.
			PrEdNode prEdNode2 = (prEdNode != null) ? prEdNode.Add(text = T._("File loading parameters", ""), configMethod.taskMethod) : null;
			configMethod.RunModel();
			// m_DefinitionStrategy fills the format-loading items and also receives prEdNode2 for
			// its own nodes. The Convert Grayscale item it may add is removed on the next line.
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.Set_FormatLoadingSettings_PIL(configMethod.taskMethod, from, true, prEdNode2);
			configMethod.taskMethod.RemoveItem("Convert", "Grayscale");
			configMethod.RunModel();
			// Items between Begin_SubGroup and End_SubGroup form a subgroup titled by the value in
			// text. AwakeModel then attaches that page under the loading node.
			configMethod.taskMethod.Begin_SubGroup("File loading settings", text = T._("FLIST", ""));
			// A code page of -1 is both the stored default and the reset value.
			itemBase = configMethod.taskMethod.AddListBox(null, "FileList", "CodePage", T._("Code page", ""), from.GetInt("FileList", "CodePage", -1, 0), new int?(-1), Tp_DataStructExtender.GetCodepagesList(true));
			itemBase.HelpTooltip = T._("Select character encoding for file list files, e.g., \"Unicode\" or \"ASCII\"", "");
			configMethod.taskMethod.End_SubGroup();
			// Attaches the file-list code page page under the loading node and starts a fresh
			// list.
			configMethod.AwakeModel(text, prEdNode2);
			configMethod.taskMethod.Begin_SubGroup("File loading settings", text = "Outlook");
			itemBase = configMethod.taskMethod.AddBool(null, "Interface", "SetOutlookDnDFilenameAsSubject", T._("Use mail subject as filename when file drag-and-drop from Outlook to the file list", ""), from.GetBool("Interface", "SetOutlookDnDFilenameAsSubject", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("By default, the program uses email subject as filename when Outlook emails are added via drag-and-drop. If this feature is disabled, commas and periods may be replaced with underscores, which doesn't look good (due to poor handling of filenames by some file systems)", "");
			configMethod.taskMethod.End_SubGroup();
			// The drag-and-drop subject option becomes its own page under the loading node.
			configMethod.AwakeModel(text, prEdNode2);
			text = T._("Converting", "");
			// Only the named Convert key is requested from the convert section builder.
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.Set_ConvertSection_PIL(configMethod.taskMethod, from, text, new string[]
			{
				"Internal_Cnv_Eng"
			});
			// The last item added is cast to EditableStringListItem; the default text is set only
			// when that cast succeeds.
			EditableStringListItem editableStringListItem = Enumerable.Last<ItemBase>(configMethod.taskMethod) as EditableStringListItem;
			if (editableStringListItem != null)
			{
				// Builds a key=value line with each helper name in quotes and separated by commas,
				// in the same order SetupInstance and QueryInstance store the list.
				editableStringListItem.DefaultText = string.Concat(new string[]
				{
					"SetHelper_Pdf_Pdf=\"",
					((HelperId)30).ToString(),
					"\",\"",
					((HelperId)31).ToString(),
					"\",\"",
					((HelperId)37).ToString(),
					"\""
				});
			}
			// Attachments, post processing and the List of Documents pages follow as siblings
			// under the Document node.
			configMethod.AwakeModel(text, prEdNode);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PrintAttachments_PIL(configMethod.taskMethod, from);
			configMethod.AwakeModel(T._("Attachments", ""), prEdNode);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PrintingPostProcessing_PIL(configMethod.taskMethod, from);
			configMethod.AwakeModel(T._("Post processing", ""), prEdNode);
			text = T._("List of Documents", "");
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PrintSection_PIL(configMethod.taskMethod, from, text, new string[]
			{
				"PrintListTimes"
			});
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "IsUniqueContent", T._("Unique content in file list", ""), from.GetBool("Interface", "IsUniqueContent", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("This prevents adding the same file to the List of Documents. Disable this setting if you want to add the same file more than once", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "RemovePrintedItemsFromTheList", T._("Remove printed items from the list", ""), from.GetBool("Interface", "RemovePrintedItemsFromTheList", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("After a batch printing session is complete, a dialog appears suggesting to clear the List of Documents. Disable this setting if you don't want this dialog to appear", "");
			configMethod.AwakeModel(text, prEdNode);
			// Second top-level node. Printer-related pages below attach to prEdNode3.
			PrEdNode prEdNode3 = configMethod.AwakeModel(T._("Printer", ""), pool);
			text = T._("Printing settings", "");
			// The printer name field appears only when the caller sets iscounter2.
			if (iscounter2)
			{
				configMethod.taskMethod.AddString(text, "Print", "PrinterName", T._("Printer name", ""), from.GetString("Print", "PrinterName", "", 0), null);
			}
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_DocumentPrintingSettings_PIL(configMethod.taskMethod, from);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PrintSection_PIL(configMethod.taskMethod, from, text, new string[]
			{
				"PrintEveryNPagesAsNewPrintJob"
			});
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "CheckPrinterModelWhenChanging", T._("Keep printer-specific settings when switching to another printer of the same model", ""), from.GetBool("Interface", "CheckPrinterModelWhenChanging", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Use this feature to save modified printer-specific settings when switching between printers of the same model. When set to \"Yes\", it keeps paper source, paper size, and duplex mode settings intact (if modified) when another printing device of the same model is selected. Note: It may work slowly for network printers", "");
			// The current value is kept in cond because it also picks the initial validation rule
			// of the page-range item below.
			bool cond = from.GetBool("Interface", "AllowAdvancedPageRangeSyntax", false, 0);
			BoolItem pageRangeSyntaxItem = configMethod.taskMethod.AddBool(text, "Interface", "AllowAdvancedPageRangeSyntax", T._("Allow advanced page range syntax", ""), cond, new bool?(false));
			pageRangeSyntaxItem.HelpTooltip = T._("Enable advanced page range syntax for entering Microsoft Word-style customized page ranges with Page and Chapter numbers. For example: p1s1, p1s2, p2s3-p8s3\n\nNote: This feature only works with DOC and DOCX file formats and is not compatible with Single Print Job mode.", "");
			BoolItem boolItem = null;
			// The lookup result is null when the print section builder added no General PageRange
			// item, or added one of another type. In that case the move and the handler below are
			// skipped.
			ItemBase itemBase2 = configMethod.taskMethod.TryGetItem("General", "PageRange");
			configMethod.queueMethod = (itemBase2 as PageRangeListItem);
			// Because queueMethod is stored on ConfigMethod, the OnChange handler can reach the
			// same item later.
			if (configMethod.queueMethod != null)
			{
				configMethod.taskMethod.TryMoveItem(pageRangeSyntaxItem, configMethod.queueMethod);
				// The page-range validation rule starts from the stored setting: paraphrase when
				// advanced syntax is on, subIdOrFragment when it is off.
				configMethod.queueMethod.ValidationRule = (cond ? PageRangeComboBox.ValidationRuleType.paraphrase : PageRangeComboBox.ValidationRuleType.subIdOrFragment);
				// Toggling the checkbox calls SetModel, which switches the rule without reopening
				// the dialog.
				pageRangeSyntaxItem.OnChange += new Action<bool>(configMethod.SetModel);
			}
			configMethod.AwakeModel(text, prEdNode3);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PageLayout_PIL(configMethod.taskMethod, from);
			configMethod.AwakeModel(T._("Page layout", ""), prEdNode3);
			text = T._("Multiple pages per sheet", "");
			// The collage settings are rebuilt from the PagesCollage section and turned into a
			// dialog item under the current group.
			itemBase = Tp_DataStructExtender.Set(Tp_PagesCollage.FromIni(from, "PagesCollage", ""), configMethod.taskMethod, text, "PagesCollage", "", null);
			itemBase.HelpTooltip = T._("Arrange several pages of a multipage document (or multiple documents) on a single sheet of paper in 'Multiple pages per sheet mode' or 'Booklet mode'", "");
			configMethod.AwakeModel(text, prEdNode3);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PaperSources_PIL(configMethod.taskMethod, from);
			configMethod.AwakeModel(T._("Paper sources", ""), prEdNode3);
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_ServicePages_PIL(configMethod.taskMethod, from, ref boolItem, "Filename with Print Conductor logo", "Cover - folder name", issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.Def_AttachmentsCoverPagePageTemplate, ivk, true);
			configMethod.AwakeModel(T._("Service pages", ""), prEdNode3);
			// Read before the single-print-job builder runs, because IncludeModel uses this stored
			// name when that builder calls it back.
			configMethod.m_InvocationMethod = from.GetString("Print", "PrintJobName", "Print Conductor's single print job", 0);
			// IncludeModel is passed as the factory for the job name picker, so the picker is
			// created inside the builder's chosen group.
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_SinglePrintJob_PIL(configMethod.taskMethod, from, "Print Conductor's single print job", new Func<string, ItemBase>(configMethod.IncludeModel));
			configMethod.AwakeModel(T._("Single print job mode", ""), prEdNode3);
			text = T._("Printer load balancing", "");
			// The printer load balancing section is read from from and rendered into the current
			// page.
			Tp_DataStructExtender.Set(Tp_PrinterLoadBalancing.FromIni(from, "PrinterLoadBalancing", ""), configMethod.taskMethod, text, "PrinterLoadBalancing", false);
			configMethod.AwakeModel(text, prEdNode3);
			// Third top-level node. All remaining pages attach to prEdNode4.
			PrEdNode prEdNode4 = configMethod.AwakeModel(T._("Application", ""), pool);
			text = T._("On program start", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "CheckForUpdates", T._("Check for updates", ""), from.GetBool("Interface", "CheckForUpdates", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Allow Print Conductor to automatically check for updates when a new minor or major update is released", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "RestoreLastSession", T._("Restore list of documents from last session", ""), from.GetBool("Interface", "RestoreLastSession", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Restore the previous session with all files and settings, including individual item settings", "");
			PropertyItemList propertyItemList = configMethod.taskMethod;
			string groupName = text;
			string section_Name = "Interface";
			string key = "LoadFoldersAtStart";
			string label = T._("Load files from folders", "");
			// The folder list picker needs a list to start from.
			List<string> list = from.GetStringList("Interface", "LoadFoldersAtStart", null);
			// A missing key becomes a one-element list holding an empty string rather than null.
			if (list == null)
			{
				list = new List<string>(1)
				{
					""
				};
			}
			itemBase = propertyItemList.AddFolderListPicker(groupName, section_Name, key, label, list, "");
			itemBase.HelpTooltip = T._("Select a folder with files to be automatically imported to the List of Documents at program startup", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "RememberPrinterNameAndSettings", T._("Load printer and properties used last time", ""), from.GetBool("Interface", "RememberPrinterNameAndSettings", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Load the same printer as last time (when Print Conductor was closed) and restore the \"Printer Properties\" from the previous session – you will have the same printer settings that were applied last time", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "LoadCustomColumnConfiguration", T._("Load columns from restore point", ""), from.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Load previously saved column configuration from a restore point (\"Create restore point\" in the context menu), including displayed columns, their position and width, and sorting of items in the List of Documents.", "");
			itemBase = configMethod.taskMethod.AddListBox(text, "Interface", "OpenMainWindowMode", T._("Open main window", ""), from.GetInt("Interface", "OpenMainWindowMode", 0, 0), new int?(0), new List<Tuple<string, int>>(2)
			{
				new Tuple<string, int>(T._("On center of primary display", ""), 0),
				new Tuple<string, int>(T._("On previous position", ""), 1)
			});
			itemBase.HelpTooltip = T._("Decide how you want the main window of Print Conductor to open when you launch the program, and where it should be positioned on the screen", "");
			configMethod.AwakeModel(text, prEdNode4);
			text = T._("User interface", "");
			string text2 = string.Format(T._("Allow only 1 copy of {0} at a time", ""), "Print Conductor");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "AllowOnly1CopyOfAppAtATime", text2, from.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Allow only one instance of Print Conductor to run at a time", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "ShowPrintedInfoDialog", T._("Show printed info dialog", ""), from.GetBool("Interface", "ShowPrintedInfoDialog", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Show dialog after processing all items in the List of Documents", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "ShowPauseDialog", T._("Show \"Job is paused\" dialog", ""), from.GetBool("Interface", "ShowPauseDialog", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("If this setting is set to \"Yes\", a dialog window with information about processed files will appear if printing the List of Documents is paused by clicking the orange \"Pause\" button in the middle of the process", "");
			itemBase = configMethod.taskMethod.AddCustomDialogPicker(text, "Interface", "", T._("Preview pane", ""), new CustomDialogData<TestsImporter>(from, "Interface", null));
			itemBase.HelpTooltip = T._("Preview pane settings", "");
			itemBase = configMethod.taskMethod.AddListBox(text, "Interface", "AdditionalPane", T._("Additional pane", ""), from.GetInt("Interface", "AdditionalPane", -1, 0), new int?(-1), new List<Tuple<string, int>>(3)
			{
				new Tuple<string, int>("None", -1),
				new Tuple<string, int>("History", 0),
				new Tuple<string, int>("Watermark", 1)
			});
			itemBase.HelpTooltip = T._("Additional pane type", "");
			string defVal = issuerStatusSchema._HelperStrategy.loadedIni.GetString("Install", "Language", "en", 0);
			itemBase = configMethod.taskMethod.AddCustomDialogPicker(text, "Interface", "Language", T._("Interface language", ""), new LanguageSelector(from, defVal));
			itemBase.HelpTooltip = T._("Switch the interface language", "");
			itemBase = configMethod.taskMethod.AddListBox(text, "Interface", "StartButtonBehavior", T._("Enable \"Start Printing\" button when", ""), from.GetInt("Interface", "StartButtonBehavior", 0, 0), new int?(0), new List<Tuple<string, int>>(2)
			{
				new Tuple<string, int>("Items are added", 0),
				new Tuple<string, int>("Items are selected", 1)
			});
			itemBase.HelpTooltip = T._("Change the \"Start Printing\" button behavior. \"Items are selected\" makes the button active only when at least one item in the List of Documents is selected", "");
			List<Tuple<int, string>> list2 = new List<Tuple<int, string>>
			{
				new Tuple<int, string>(0, T._("Copies", "")),
				new Tuple<int, string>(1, T._("Duplex mode", "")),
				new Tuple<int, string>(2, T._("Page orientation", "")),
				new Tuple<int, string>(3, T._("Page range", "")),
				new Tuple<int, string>(4, T._("Paper source", "")),
				new Tuple<int, string>(5, T._("Paper source for selected pages", "")),
				new Tuple<int, string>(6, T._("Paper size", "")),
				new Tuple<int, string>(7, T._("Scale mode", "")),
				new Tuple<int, string>(8, T._("Color mode", "")),
				new Tuple<int, string>(9, T._("Custom text", "")),
				new Tuple<int, string>(10, T._("Multiple pages per sheet", "")),
				new Tuple<int, string>(11, T._("Printer profile", "")),
				new Tuple<int, string>(12, T._("Additional watermarks", ""))
			};
			List<int> list3 = new List<int>
			{
				0,
				1,
				2,
				3,
				4,
				5,
				6,
				7,
				8,
				9,
				10,
				11,
				12
			};
			string groupName2 = text;
			string section_Name2 = "Interface";
			string key2 = "SeparateSettingsFields";
			string label2 = T._("List of settings for \"Item settings\" dialog window", "");
			List<int> list4 = from.GetIntList("Interface", "SeparateSettingsFields");
			// When no stored list exists, all thirteen field ids 0 to 12 are preselected. list2
			// pairs each id with its label.
			itemBase = configMethod.taskMethod.AddListBoxMultiSelect(groupName2, section_Name2, key2, label2, list4 ?? list3, list3, list2, false);
			itemBase.HelpTooltip = T._("Adjust which settings to show in the \"Item settings\" dialog window (right-click any file in the List of Documents and choose \"Item settings...\") according to your preferences.", "");
			configMethod.AwakeModel(text, prEdNode4);
			// The downloads folder default and the newline-separated skip masks passed here are
			// the same literals ConcatInstance uses as defaults.
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.ps.Set_PrintingFilesAndFolders_PIL(configMethod.taskMethod, from, "%USERPROFILE%\\Downloads\\%APPNAME%", new Func<string, string>(WriterStrategy.CompareValue), "~$*.*\n*.db\ndesktop.ini");
			text = T._("Files and folders", "");
			configMethod.taskMethod.AddSeparator(text);
			itemBase = configMethod.taskMethod.AddCustomDialogPicker(text, "Interface", "AddDocumentsDialogInitialFolder", T._("Initial folder for \"Add documents\"", ""), new InitialFolderSelector(from, "AddDocumentsDialogInitialFolder", null));
			itemBase.HelpTooltip = T._("\"Add documents\" dialog initial folder", "");
			itemBase = configMethod.taskMethod.AddCustomDialogPicker(text, "Interface", "AddFolderDialogInitialFolder", T._("Initial folder for \"Add folder\"", ""), new InitialFolderSelector(from, "AddFolderDialogInitialFolder", null));
			itemBase.HelpTooltip = T._("\"Add folder\" dialog initial folder", "");
			configMethod.AwakeModel(T._("Files and folders", ""), prEdNode4);
			text = T._("Task processor", "");
			issuerStatusSchema._InvocationStrategy.m_DefinitionStrategy.Set_GeneralSection_PIL(configMethod.taskMethod, from, text, new string[]
			{
				"Timeout",
				"LeaksLimitMb",
				"RestartAfterJobs",
				"EnableCustomScripts",
				"DisabledHelpers",
				"RasterImageHelperId",
				"RebexMHT2PDFHelperId",
				"PdfExtractAttachmentsHelperId",
				"MsgExtractAttachmentsHelperId",
				"FileList2IniHelperId",
				"TryUseActiveComInstance"
			});
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "WaitUntilPrinterQueueIsEmpty", T._("Wait until printer queue is empty", ""), from.GetBool("Interface", "WaitUntilPrinterQueueIsEmpty", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Print the next file only when the printer queue is empty", "");
			// The wait is edited as a long but limited to 0 through 2147483647 (int.MaxValue),
			// because the setting is stored and read back with GetInt.
			itemBase = configMethod.taskMethod.AddLongUpDown(text, "Interface", "WaitBeforePrintingEachDocument", T._("Wait before printing each document", ""), (long)from.GetInt("Interface", "WaitBeforePrintingEachDocument", 0, 0), new long?(0L), 0L, 2147483647L, 1L, "{0} sec");
			itemBase.HelpTooltip = T._("Wait before printing each document", "");
			configMethod.AwakeModel(text, prEdNode4);
			text = T._("Internet connection", "");
			itemBase = configMethod.taskMethod.AddString(text, "Interface", "UserName", T._("User name", ""), from.GetString("Interface", "UserName", null, 0), null);
			itemBase.HelpTooltip = T._("Username for printing files from the web (URL as a source)", "");
			itemBase = configMethod.taskMethod.AddString(text, "Interface", "Password", T._("Password", ""), from.GetString("Interface", "Password", null, 0), null);
			itemBase.HelpTooltip = T._("Password for printing files from the web (URL as a source)", "");
			configMethod.AwakeModel(text, prEdNode4);
			text = T._("Statistics", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "ShowPrintEstimationDialog", T._("Show print estimation report", ""), from.GetBool("Interface", "ShowPrintEstimationDialog", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Before a batch print session starts, you can invoke the \"Print estimation report\". It shows what documents and document types will be printed, how many pages are estimated to print, and how much paper will be used", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "ShowColorAndBWColumns", T._("Show number of color and B/W pages", ""), from.GetBool("Interface", "ShowColorAndBWColumns", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Display \"Color pages\" and \"BW pages\" columns in the \"Print estimation report\". They show how many color and black-and-white pages will be printed in the current session", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "PagesNumber_ExactButSlowly", T._("Show exact number of pages", ""), from.GetBool("Interface", "PagesNumber_ExactButSlowly", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("Print Conductor accesses every file within a List of Documents to get information about it, checking the number of pages contained in each file. By default, this process is quick, and the number of pages might be incorrect. Enable this setting to increase accuracy (it may take more time)", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "PagesNumber_ConsiderEmbeddedFiles", T._("Include embedded files in the page count", ""), from.GetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", false, 0), new bool?(false));
			itemBase.HelpTooltip = T._("By default, Print Conductor does not include the file attachments into the total page count. But you can enable adding the attached files' page number into the print statistics as well. This applies to email message files with attachments (EML, MSG) and PDF documents with attachments", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "IncludeServicePagesToEstimationReport", T._("Include service pages in the estimation report", ""), from.GetBool("Interface", "IncludeServicePagesToEstimationReport", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Include service pages to the estimation report", "");
			configMethod.taskMethod.AddSeparator(text);
			itemBase = configMethod.taskMethod.AddListBox(text, "Interface", "ReportType", T._("Detailed report type", ""), from.GetInt("Interface", "ReportType", 0, 0), new int?(0), LocalizedEnums.NamesOf<ExternalConnectionValues>(new Func<ExternalConnectionValues, string>(WriterStrategy.DisableValue)));
			itemBase.HelpTooltip = T._("Select the type of \"Detailed report\" – a report that is generated after the print session is over: \"Summary\", \"Summary without pages\", \"Summary on each folder\"", "");
			BoolItem boolItem2 = configMethod.taskMethod.AddBool(text, "Interface", "AutoCreateDetailedReportFile", T._("Create a detailed report after a print session", ""), from.GetBool("Interface", "AutoCreateDetailedReportFile", false, 0), new bool?(false));
			((ItemBase)boolItem2).HelpTooltip = T._("Create a detailed report after a print session", "");
			itemBase = configMethod.taskMethod.AddFolderPicker(text, "Interface", "DetailedReportFolder", T._("Detailed report folder", ""), from.GetString("Interface", "DetailedReportFolder", "", 0), null, null);
			itemBase.HelpTooltip = T._("Save detailed report to the specified folder", "");
			// Links the report folder picker to the auto-create checkbox.
			boolItem2.AddDependencyItem(itemBase);
			configMethod.AwakeModel(T._("Statistics", ""), prEdNode4);
			text = T._("Logging", "");
			issuerStatusSchema._QueueStrategy.Set_PIL(ref configMethod.taskMethod, from, text, "Log");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "CollectUsageMetrics", T._("Collect usage metrics", ""), from.GetBool("Interface", "CollectUsageMetrics", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("Check and send non-personal data from the user's PC such as the software version, hardware hash (not unique), OS language, OS name and version", "");
			configMethod.AwakeModel(text, prEdNode4);
			text = T._("On program exit", "");
			// The dialog shows the opposite of the stored flag: the stored
			// RestorePrinterPropertiesOnExit value true, which is also the default, is displayed
			// as "Keep changes" false.
			BoolItem boolItem3 = configMethod.taskMethod.AddBool(text, "Interface", "RestorePrinterPropertiesOnExit", T._("Keep changes to printer properties", ""), !from.GetBool("Interface", "RestorePrinterPropertiesOnExit", true, 0), new bool?(false));
			// InverseOnSave flips the value back when saving, so the stored key keeps its original
			// meaning.
			boolItem3.InverseOnSave = true;
			((ItemBase)boolItem3).HelpTooltip = T._("Save changes made to printer properties in Print Conductor. If it's disabled, the printer's settings will return to the initial state (before they were changed through Print Conductor) after exiting the program", "");
			itemBase = configMethod.taskMethod.AddBool(text, "Interface", "ShowRestoreLastSessionDialog", T._("Show restore last session dialog", ""), from.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0), new bool?(true));
			itemBase.HelpTooltip = T._("When quitting Print Conductor, open a dialog suggesting to load the current List of Documents again in the next session", "");
			configMethod.AwakeModel(text, prEdNode4);
		}

		/// <summary>
		/// Adds one mask to the shared skip list. It is used as the ForEach action when
		/// ConcatInstance fills in the default masks.
		/// </summary>
		private void ExcludeInstance(string res)
		{
			this._SingletonStrategy._InvocationStrategy.m_ParamsStrategy.Add(res);
		}

		/// <summary>
		/// Decides whether QueryInstance must prepare a settings file. It returns true when the
		/// file is missing, or when it was last written before the install time stored in
		/// loadedIni. It returns false in every other case, including any exception.
		/// </summary>
		private bool InsertInstance()
		{
			// A missing file always counts as needing preparation.
			if (!FSExtensions.FileExists(this.FilePath))
			{
				return true;
			}
			try
			{
				// InstallTime is stored as a DateTime.ToBinary value. A missing key gives 0, which
				// decodes to DateTime.MinValue, and no write time is earlier than that, so the
				// file is then treated as current.
				DateTime value = DateTime.FromBinary(this._SingletonStrategy._HelperStrategy.loadedIni.GetLong("Install", "InstallTime", 0L, 0));
				DateTime dateTime;
				// If the last write time cannot be read, the file is treated as current.
				if (LongFile.TryGetLastWriteTime(this.FilePath, out dateTime) && dateTime < value)
				{
					// The stale file is deleted only when neither m_IdentifierImporter is set nor
					// an import path is given; otherwise QueryInstance decides what to do with it.
					if (!this._SingletonStrategy._HelperStrategy.m_IdentifierImporter && Utils.StringExtensions.IsNullOrEmpty(this._SingletonStrategy._HelperStrategy.m_CallbackImporter))
					{
						// The saved last.flist in the same folder is removed along with the
						// settings file.
						FSExtensions.DeleteFile(this.FilePath);
						FSExtensions.DeleteFile(LongPath.Combine(this.FolderPath, "last.flist"));
						this._SingletonStrategy._QueueStrategy.Warning("Old settings from previous installation was found and removed from: \"" + this.FilePath + "\"");
					}
					// Returns true whether or not the files were deleted, so QueryInstance still
					// runs its branches.
					return true;
				}
			}
			catch
			{
			}
			// Any exception thrown above is swallowed and reported as false, which leaves the
			// existing file untouched.
			return false;
		}

		/// <summary>
		/// Holds a single shared instance and a lazily cached delegate used by ConcatInstance to
		/// convert printer tuples.
		/// </summary>
		[Serializable]
		private sealed class DecoratorImporterDef
		{
			/// <summary>
			/// Created once by the static constructor; ResetModel is bound to this instance.
			/// </summary>
			public static readonly ProducerStatusSchema.DecoratorImporterDef getterMethod;

			/// <summary>
			/// Starts null and is filled on the first ConcatInstance call; later calls reuse the
			/// cached delegate.
			/// </summary>
			public static Func<Tuple<string, byte[]>, Tuple<string, object>> _ExporterMethod;

			static DecoratorImporterDef()
			{
				getterMethod = new ProducerStatusSchema.DecoratorImporterDef();
			}

			public DecoratorImporterDef()
			{
			}

			/// <summary>
			/// Builds a new tuple holding the same name and the same byte array reference typed as
			/// object; the bytes are not copied.
			/// </summary>
			internal Tuple<string, object> ResetModel(Tuple<string, byte[]> x)
			{
				return new Tuple<string, object>(x.Item1, x.Item2);
			}
		}

		/// <summary>
		/// Holds the state shared by RestartInstance and the callbacks it registers: the page list
		/// currently being filled, the page-range item whose rule can change, and the stored print
		/// job name.
		/// </summary>
		private sealed class ConfigMethod
		{
			/// <summary>
			/// Set only when a PageRangeListItem exists; SetModel assumes it is non-null.
			/// </summary>
			public PageRangeListItem queueMethod;

			/// <summary>
			/// Replaced with a new empty list each time a page is attached, so items never appear
			/// on two pages.
			/// </summary>
			public PropertyItemList taskMethod;

			/// <summary>
			/// Current single print job name, read from the Print section before IncludeModel can
			/// be called.
			/// </summary>
			public string m_InvocationMethod;

			public ConfigMethod()
			{
			}

			/// <summary>
			/// OnChange handler for the advanced page-range checkbox. It applies the same mapping
			/// used at dialog build time: true gives paraphrase, false gives subIdOrFragment.
			/// </summary>
			internal void SetModel(bool cond)
			{
				this.queueMethod.ValidationRule = (cond ? PageRangeComboBox.ValidationRuleType.paraphrase : PageRangeComboBox.ValidationRuleType.subIdOrFragment);
				// Raised with a null name after the rule changes, so the item reports a change
				// without naming a single property.
				this.queueMethod.OnPropertyChanged(null);
			}

			/// <summary>
			/// Creates the job name macro picker in the group the caller gives, starting from the
			/// stored name and offering ReflectInstance's fixed name as the default.
			/// </summary>
			internal ItemBase IncludeModel(string group)
			{
				return this.taskMethod.AddMacrosPicker(group, "Print", "PrintJobName", T._("Single print job name", ""), this.m_InvocationMethod, ProducerStatusSchema.ReflectInstance(), MacrosWrapper.Get_SinglePrintJobNameTemplate_MacroList());
			}

			/// <summary>
			/// Attaches the current list under node with the given title, then starts a new list.
			/// It returns the new child node, or null when node is null, in which case the current
			/// items are discarded.
			/// </summary>
			internal PrEdNode AwakeModel(string groupName, PrEdNode node)
			{
				// Computed before RunModel, because node.Add needs the list that is about to be
				// replaced.
				PrEdNode result = (node == null) ? null : (node.Add(groupName, this.taskMethod) ?? null);
				this.RunModel();
				return result;
			}

			/// <summary>
			/// Starts a new empty page list; the previous one stays with whatever node it was
			/// attached to.
			/// </summary>
			internal void RunModel()
			{
				this.taskMethod = new PropertyItemList();
			}
		}
	}
}
