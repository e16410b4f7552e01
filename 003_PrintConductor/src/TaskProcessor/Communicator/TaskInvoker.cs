/*
 * Turns the conversion options held in this class's fields into a request IniFile, sends it
 * through the inherited SendCommand, and loads and saves the same options to and from IniFile
 * sections. The constructor gives every option a default. LoadCommunicatorSetting,
 * LoadConvertSetting and LoadAdditionalSettings each overwrite one group of fields from an
 * IniFile, and the matching Save methods write that group back. ConvertFile reads the fields when
 * it is called, so settings must be loaded or assigned first, and it returns at once while the
 * inherited executorDoing flag is set. FillPropertyItems reads an IniFile directly rather than the
 * fields to build an editable property list, and OnFillLoadingSettings copies the per-format
 * fields into one settings section for the base class.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Localization;


namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Builds on Communicator and uses its log, executorDoing, logTPFilepath and SendCommand
	/// members. Each override below calls the base method before doing its own work, so the base
	/// class's keys are read or written before this class's keys.
	/// </summary>
	public class TaskInvoker : Communicator
	{
		public Utils.AppsInfo appInfo;
		/// <summary>
		/// Maps type names to FileType values. LoadConvertSetting uses it to resolve helper keys,
		/// and the Func helpers use it when they read or write the output type and the shown format
		/// lists.
		/// </summary>
		public Utils.FilesInfo fileInfo;
		/// <summary>
		/// Set to 300 by the constructor and, when the key is absent, by LoadCommunicatorSetting.
		/// ConvertFile copies it unchanged into the request.
		/// </summary>
		public int rasterizationResolution;
		/// <summary>
		/// Both the constructor and LoadCommunicatorSetting default it to the FileFilter_RangeAll
		/// resource string.
		/// </summary>
		public string pageRange;
		/// <summary>
		/// Can be null, because LoadCommunicatorSetting falls back to null when the key is absent.
		/// ConvertFile and SaveCommunicatorSetting pass it to SetStringList as it is.
		/// </summary>
		public List<string> srcPwd;
		/// <summary>
		/// Defaults to a list holding one empty string, not to an empty list. The constructor,
		/// LoadCommunicatorSetting and FillPropertyItems all use that same default.
		/// </summary>
		internal List<string> mailTargetList;
		/// <summary>
		/// LoadCommunicatorSetting leaves this null when its key is absent.
		/// </summary>
		internal List<string> attachmentsOnlyTypes;
		internal Utils.SortAttachments attachmentsSorting;
		private string demoVersionText;
		private string demoVersionLink;
		/// <summary>
		/// Maps a pair of file types to the helpers to add for that pair. LoadConvertSetting clears
		/// and rebuilds the map. SaveConvertSetting and OnFillConvertSettings write one indexed
		/// string value per helper. Each pair has one entry, and on load the first key that
		/// resolves to a pair wins.
		/// </summary>
		internal Dictionary<Tuple<Utils.FileType, Utils.FileType>, List<Utils.HelperId>> addHelpers;
		/// <summary>
		/// When this holds sections under the SettingIni_RecSplToEmbFieldOpers name, ConvertFile
		/// clones those sections into the request. It may be null, and then that step is skipped.
		/// </summary>
		private Utils.IniFile editOperSettings;
		/// <summary>
		/// Defaults to the FileNameTmpl_Full resource string, both in the constructor and in
		/// LoadConvertSetting.
		/// </summary>
		internal string outFileNameTemplate;
		/// <summary>
		/// Stored in the IniFile as its integer value. LoadConvertSetting casts the stored integer
		/// back without checking its range, with 1 as the default.
		/// </summary>
		public Utils.TreatAttachments convertAttachments;
		public Utils.ExistingFileMode existingFileActions;
		public bool grayscale;
		/// <summary>
		/// Must not be null. LoadConvertSetting calls Clear on it when no list is stored, and
		/// ConvertFile and SaveConvertSetting enumerate it.
		/// </summary>
		public List<Utils.OCRLanguage> ocrLanguages;
		internal bool openOutputInExplorer;
		internal string mailSourcePassword;
		internal bool requestBarcodeMerge;
		internal bool recurseSubfolders;
		/// <summary>
		/// Can be null after LoadConvertSetting when the key is absent.
		/// </summary>
		internal List<string> rootScanDirs;
		public bool cad_tryUseSHXFonts;
		public List<string> cad_SHXFontFolders;
		/// <summary>
		/// Starts as A3 with both dimensions set to -1.0.
		/// </summary>
		public Utils.Paper.PD cad_paperSizeLimit;
		/// <summary>
		/// Both the constructor and LoadAdditionalSettings default this to -1.
		/// </summary>
		public int cad_defaultLineWeight;
		public string cad_worksheetName;
		public bool cad_splitWorksheets;
		public bool cad_skipModelView;
		/// <summary>
		/// LoadAdditionalSettings calls Get on the existing instance, so the constructor must
		/// create it first.
		/// </summary>
		public Tp_Margins cad_PageMargins;
		internal bool doc_PrintMarkups;
		internal Utils.DOCMarkupMode doc_PrintMarkupsMode;
		internal bool doc_ResetSeparatedFiles;
		internal bool filter_ConversionSourceText;
		public List<string> excel_worksheetNames;
		public bool excel_splitWorksheets;
		/// <summary>
		/// The ZPL defaults of 8, 4.0 and 6.0 are the same in the constructor, in
		/// LoadAdditionalSettings and in FillPropertyItems.
		/// </summary>
		public int zpl_dpmm;
		public decimal zpl_Width;
		public decimal zpl_Height;
		public string zpl_ProxyHost;
		public int zpl_ProxyPort;
		/// <summary>
		/// Like the margin fields, LoadAdditionalSettings fills this existing instance through Get
		/// rather than replacing it.
		/// </summary>
		public Tp_Font txt_Font;
		/// <summary>
		/// Defaults to -1, which FillPropertyItems also uses as the default selected code page.
		/// </summary>
		public int txt_CodePage;
		public decimal txt_LineSpacing;
		public Utils.Paper.PD txt_PaperSize;
		public Tp_Margins txt_PageMargins;
		public bool pdf_DrawAnnotations;
		public string pdf_PortfolioFilesSorting;
		public Utils.Paper.PD pdf_FromHtmlPageSize;
		public Utils.Paper.PD pdf_FromMailPageSize;
		public Tp_Margins html_PageMargins;
		/// <summary>
		/// LoadConvertSetting replaces a missing or empty list with JPEG, PDF, PNG, Text and TIFF.
		/// </summary>
		internal List<Utils.FileType> shownOutFormats;
		/// <summary>
		/// Holds save settings keyed by output type. When ConvertFile finds an entry for the
		/// requested type, that entry writes the format options and the per-type switch is skipped.
		/// The constructor fills DocX, Gif, Jpeg, Pdf and Xps.
		/// </summary>
		public Dictionary<Utils.FileType, FormatSaveSettings> ofms;
		/// <summary>
		/// This field and the TIFF and text fields below are read by ConvertFile only when the
		/// output type has no entry in ofms.
		/// </summary>
		public Utils.PixelType pngColorspace;
		public Utils.PixelType tiffColorspace;
		/// <summary>
		/// ConvertFile does not send this value as it is. It goes through GetTiffCompression, which
		/// can replace it based on tiffColorspace.
		/// </summary>
		public Utils.TiffCompression tiffCompression;
		public Utils.MultipageType tiffMultipage;
		/// <summary>
		/// Defaults to -1 and is sent unchanged under the TifMergeNum key.
		/// </summary>
		public int tiffInsertTo;
		public string tiffCombineFile;
		public bool tiffDithering;
		public Utils.MultipageType textMultipage;
		public bool textOcr;

    /// <summary>
    /// ConvertFile adds its extra section of fixed display values only when this text is not null
    /// or empty.
    /// </summary>
    public string DemoVersionText
    {
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get => demoVersionText;
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set => demoVersionText = value;
    }
		
    /// <summary>
    /// ConvertFile writes this only together with a non-empty DemoVersionText, and writes an empty
    /// string when it is null.
    /// </summary>
    public string DemoVersionLink
    {
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get => demoVersionLink;
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set => demoVersionLink = value;
    }
		
    /// <summary>
    /// Редактируемые настройки преобразования
    /// </summary>
    public Utils.IniFile EditOperSettings
    {
      // ConvertFile reads this through the property, so assigning null simply turns off the
      // section merge.
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get => editOperSettings;
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set => editOperSettings = value;
    }
		
		/// <summary>
		/// Builds one request IniFile from the current field values and sends it with SendCommand.
		/// The first section gets the source, output and common options. A second section is added
		/// when DemoVersionText is set. The format options for outFileType come from its ofms entry
		/// or from the switch below. Edit-operation sections and additionalIni are merged in last.
		/// The method returns rc_ProcessBusy or rc_UnsupportedFileType before sending anything;
		/// otherwise it returns the code from SendCommand.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Utils.ERetcode ConvertFile(string filepath, string archive, string outFolder, Utils.FileType outFileType, out Utils.IniFile result, Utils.IniFile additionalIni = null)
		{
			// An out parameter has to be assigned on every path, so it is set to null first. Both
			// early returns leave result null.
			result = null;
			// While the inherited executorDoing flag is set, no request is built or sent.
			if (executorDoing) return Utils.ERetcode.rc_ProcessBusy;
			if (log != null)
				log.Log(string.Format(__Res.GetString("CommunicatorSrvr_Task_param"), filepath, outFileType, outFolder));
			// A new IniFile is built on every call, so no values carry over from an earlier
			// conversion.
			Utils.IniFile ini = new Utils.IniFile();
				// The task type and pipe name written here are fixed resource strings that do not
				// depend on any field.
				ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_Type"), __Res.GetString("TaskIni_rqst_Section"), 0);
				ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_Pipe"), __Res.GetString("CommunicatorConvSrvr_Task_Pipe"), 0);
				ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_SrcFile"), filepath, 0);
			// The archive key is omitted for a null or empty archive, whereas pageRange and the
			// other keys below are always written.
			if (!StringExtensions.IsNullOrEmpty(archive))
				ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_SrcArchive"), archive, 0);
			ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_PageRange"), pageRange, 0);
			ini.SetStringList(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"), srcPwd);
			ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_MailSrcPswrd"), mailSourcePassword, 0);
			ini.SetStringList(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_MailTargetList"), mailTargetList);
			ini.SetStringList(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_AtchsOnlyTypes"), attachmentsOnlyTypes);
			ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_AtchsSorting"), (int)attachmentsSorting);
			// The output folder goes through Func.NormalizePath; the source file path is written
			// as given.
			ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutputDir"), Utils.Func.NormalizePath(outFolder), 0);
			ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_Resolution"), rasterizationResolution);
			ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), (int)convertAttachments);
			ini.SetBool(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_Grayscale"), grayscale, 0);
			ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutFileName"), outFileNameTemplate, 0);
			ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), (int)existingFileActions);
			ini.SetBool(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutFileExplorerRun"), openOutputInExplorer, 0);
			// The values in this section are fixed constants, apart from the text and link. They
			// do not depend on pageRange or any other field.
			if (!StringExtensions.IsNullOrEmpty(this.DemoVersionText))
			{
				ini.SetString(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_Text"), DemoVersionText, 0);
				ini.SetString(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_Link"), DemoVersionLink ?? "", 0);
				// This reuses the CommunicatorSrvr_Task_PageRange key name inside the second
				// section. It does not overwrite the pageRange value in the first section.
				ini.SetString(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_PageRange"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_CornerVal"), 0);
				ini.SetInt(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_Rotation"), 90);
				ini.SetInt(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_RgbColor"), -16248768);
				ini.SetInt(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_Opacity"), 822083583);
				ini.SetString(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_FontName"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_FontNameVal"), 0);
				ini.SetFloat(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_FontSize"), 1.75m);
				ini.SetInt(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_RowCount"), 1);
				ini.SetInt(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_RowAlign"), 1);
				ini.SetFloat(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_RowInterval"), 0.25m);
				ini.SetFloat(__Res.GetString("TaskIni_rqst_MsgDemoVersion_Section"), __Res.GetString("CommunicatorSrvr_Task_MsgDemoVersion_RowStretch"), 60);
			}
			// Func.SetFileType writes the output type through fileInfo rather than as a raw
			// integer.
			Utils.Func.SetFileType(ini, __Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutFileType"), fileInfo, outFileType);
			// Enumerable.Cast<int> unboxes each OCRLanguage. This works only while the enum's
			// underlying type is int; any other underlying type throws InvalidCastException at
			// this line.
			ini.SetIntList(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_OutOcrLanguages"), System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast<int>(ocrLanguages)));
			// With the default ofms, DocX, Gif, Jpeg, Pdf and Xps take this branch. Only Tiff,
			// Text and Png reach the switch, and every other type is rejected.
			if (ofms.ContainsKey(outFileType))
				ofms[outFileType].Save(ini, __Res.GetString("TaskIni_rqst_Section"), true);
			else
				switch (outFileType)
				{
					// The colour-mode key for TIFF uses tiffColorspace. The compression value is
					// adjusted by GetTiffCompression to fit that colour mode.
					case Utils.FileType.Tiff:
						ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifColormode"), (int)tiffColorspace);
						ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifCompression"), GetTiffCompression());
						ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifMultipage"), (int)tiffMultipage);
						ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifMergeNum"), tiffInsertTo);
						ini.SetBool(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifDithering"), tiffDithering);
						// tiffCombineFile has no default in the constructor, so this can write a
						// null value.
						ini.SetString(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifMergeFile"), tiffCombineFile);
						break;
					case Utils.FileType.Text:
						ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TxtMultipage"), (int)textMultipage);
						ini.SetBool(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TxtOcr"), textOcr);
						break;
					default:
						// PNG reuses the TifColormode key name, but the value comes from
						// pngColorspace.
						if (outFileType == Utils.FileType.Png)
							ini.SetInt(__Res.GetString("TaskIni_rqst_Section"), __Res.GetString("CommunicatorSrvr_Task_TifColormode"), (int)pngColorspace);
						else
						{
							// Any other type without an ofms entry is logged and rejected here,
							// before SendCommand runs. The log file is neither appended nor
							// deleted on this path.
							if (log != null)
								log.Error(string.Format(__Res.GetString("TaskInvoker_OptionsForType"), outFileType));
							return Utils.ERetcode.rc_UnsupportedFileType;
						}
						break;
				}
			// For any output type other than PDF, the PDF settings' extended values are also
			// written, if a Pdf entry exists. For PDF output, the Pdf entry has already saved
			// itself above.
			if (outFileType != Utils.FileType.Pdf)
				GetPdfSaveSettings()?.extSave(ini, __Res.GetString("TaskIni_rqst_Section"), true);
			// EnumSections is reached only when EditOperSettings is not null. A null or empty
			// section list skips the clone.
			List<string> sections = EditOperSettings?.EnumSections(__Res.GetString("SettingIni_RecSplToEmbFieldOpers"));
			if (!EnumerableExtensions.IsNullOrEmpty(sections))
				ini.Add(EditOperSettings.Clone(__Res.GetString("SettingIni_RecSplToEmbFieldOpers")), true);
			// additionalIni is merged after all the other steps, so it is the last thing added
			// before sending.
			if (additionalIni != null)
				ini.Add(additionalIni, true);
			// result receives this same request IniFile after sending, whether the command
			// succeeded or failed.
			Utils.ERetcode execREtcode = SendCommand(ini);
			result = ini;
			// The log file at logTPFilepath is copied into log when log is not null, and is
			// deleted either way.
			log?.AppendFrom(logTPFilepath);
			Utils.Func.DeleteFile(logTPFilepath);
			// On failure the log entry includes the text from Func.GetErrorCodeString for the
			// returned code.
			if (execREtcode == Utils.ERetcode.rc_Ok)
				log?.Ok(__Res.GetString("CommunicatorSrposr_TaskProcessed"));
			else
				log?.Error(__Res.GetString("CommunicatorSrvr_TaskChilePrsErr") + Utils.Func.GetErrorCodeString(execREtcode) + __Res.GetString("ERR_Message_Value_Delim"));
			log?.Log(__Res.GetString("ERR_Message_Value_Delim"));
			return execREtcode;
		}
		
		
		/// <summary>
		/// Reads the convert-section options into the fields, with defaults for any keys that are
		/// absent, and rebuilds addHelpers from keys found in the section.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void LoadConvertSetting(Utils.IniFile ini, string section)
		{
			// Both requestBarcodeMerge and recurseSubfolders default to true, which matches the
			// constructor.
			requestBarcodeMerge = ini.GetBool(section, __Res.GetString("CommunicatorSrvr_Task_RequestBarcodeMerge"), true, 0);
			recurseSubfolders = ini.GetBool(section, __Res.GetString("CommunicatorSrvr_Task_RecurseSubfolders"), true, 0);
			rootScanDirs = ini.GetStringList(section, __Res.GetString("CommunicatorSrvr_Task_RootScanDir"), null);
			// The stored integer is cast to TreatAttachments without a range check. The default of
			// 1 is used when the key is absent.
			convertAttachments = (Utils.TreatAttachments)ini.GetInt(section, __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), 1, 0);
			grayscale = ini.GetBool(section, __Res.GetString("CommunicatorSrvr_Task_Grayscale"), false, 0);
			existingFileActions = (Utils.ExistingFileMode)ini.GetInt(section, __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), 0);
			openOutputInExplorer = ini.GetBool(section, __Res.GetString("CommunicatorSrvr_Task_OutFileExplorerRun"), false, 0);
			mailSourcePassword = ini.GetString(section, __Res.GetString("CommunicatorSrvr_Task_MailSrcPswrd"), "", 0);
			// If the stored list is null or empty, it is replaced by the five formats below. A
			// saved empty list therefore reads back as these five formats.
			shownOutFormats = Utils.Func.GetFileTypesList(ini, section, __Res.GetString("ConvertSett_ShownOutFormats"), fileInfo);
			if (EnumerableExtensions.IsNullOrEmpty(shownOutFormats))
				shownOutFormats = new List<Utils.FileType>()
					{
						Utils.FileType.Jpeg,
						Utils.FileType.Pdf,
						Utils.FileType.Png,
						Utils.FileType.Text,
						Utils.FileType.Tiff,
					}
				;
			outFileNameTemplate = ini.GetString(section, __Res.GetString("CommunicatorSrvr_Task_OutFileName"), __Res.GetString("FileNameTmpl_Full"), 0);
			// When no list is stored, the existing list is cleared rather than replaced. This
			// relies on the constructor having created it.
			List<int> lst = ini.GetIntList(section, __Res.GetString("ConvertSett_OcrLanguages"));
			if (lst != null)
				ocrLanguages = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast<Utils.OCRLanguage>(lst));
			else
				ocrLanguages.Clear();
			// The map is cleared first, so pairs from an earlier load do not remain when their
			// keys are missing now.
			addHelpers.Clear();
			List<string> keys = ini.EnumNames(section, __Res.GetString("ConvertSett_AddHelpersToOutFormats"));
			if (keys != null)
				foreach (string key in keys)
					if (key.Length > 13)
					{
						string[] pair = key.Substring(10).Split('_');
						// Each part is prefixed with the TaskInvoker_ConverterPrfx resource string
						// and looked up through fileInfo. The key is skipped unless both lookups
						// return rc_Ok.
						if ((pair.Length >= 2) && (fileInfo.GetFileType(__Res.GetString("TaskInvoker_ConverterPrfx") + pair[0], out var outType, false) == Utils.ERetcode.rc_Ok) && (fileInfo.GetFileType(__Res.GetString("TaskInvoker_ConverterPrfx") + pair[1], out var outFrmt, false) == Utils.ERetcode.rc_Ok))
						{
							List<Utils.HelperId> helpers = new List<Utils.HelperId>();
							// Reads indexed values under the same key until it finds the first
							// empty or missing one. Values that parse to HelperId.Unknown are
							// skipped but do not end the loop. For example, values X, Bogus, Y,
							// then an empty value, give [X, Y].
							for (int i = 0; ; i++)
							{
								string helper = ini.GetString(section, key, "", i);
								if (string.IsNullOrEmpty(helper)) break;
								Utils.HelperId id = helper.TryEnumParse(Utils.HelperId.Unknown, true);
								if (id != Utils.HelperId.Unknown)
									helpers.Add(id);
							}
							// A key that yields no known helpers adds nothing, so the map never
							// holds an empty list.
							if (helpers.Count > 0)
							{
								Tuple<Utils.FileType, Utils.FileType> io_pair = new Tuple<Utils.FileType, Utils.FileType>(outType, outFrmt);
								// When two keys resolve to the same pair, the helpers from the
								// first key are kept and the later key is ignored.
								if (!addHelpers.ContainsKey(io_pair))
									addHelpers.Add(io_pair, helpers);
							}
						}
					}
		}
		
		
		/// <summary>
		/// Writes the convert-section fields back under the keys that LoadConvertSetting reads,
		/// then writes one indexed value per helper for each pair in addHelpers.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void SaveConvertSetting(Utils.IniFile ini, string section)
		{
			ini.SetInt(section, __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), (int)convertAttachments);
			ini.SetInt(section, __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), (int)existingFileActions);
			ini.SetString(section, __Res.GetString("CommunicatorSrvr_Task_MailSrcPswrd"), mailSourcePassword, 0);
			ini.SetBool(section, __Res.GetString("CommunicatorSrvr_Task_RecurseSubfolders"), recurseSubfolders);
			ini.SetStringList(section, __Res.GetString("CommunicatorSrvr_Task_RootScanDir"), rootScanDirs);
			ini.SetBool(section, __Res.GetString("CommunicatorSrvr_Task_RequestBarcodeMerge"), requestBarcodeMerge);
			ini.SetBool(section, __Res.GetString("CommunicatorSrvr_Task_Grayscale"), grayscale);
			ini.SetBool(section, __Res.GetString("CommunicatorSrvr_Task_OutFileExplorerRun"), openOutputInExplorer);
			// The shown formats are written through fileInfo, just as Func.GetFileTypesList reads
			// them.
			Utils.Func.SetFileTypesList(ini, section, __Res.GetString("ConvertSett_ShownOutFormats"), fileInfo, shownOutFormats);
			ini.SetString(section, __Res.GetString("CommunicatorSrvr_Task_OutFileName"), outFileNameTemplate);
			ini.SetIntList(section, __Res.GetString("ConvertSett_OcrLanguages"), System.Linq.Enumerable.ToList(System.Linq.Enumerable.Cast<int>(ocrLanguages)));
			// string.Format turns each FileType in the pair into its enum name to build the key.
			// Enum.GetName gives the helper's name, written at index j.
			foreach (KeyValuePair<Tuple<Utils.FileType, Utils.FileType>, System.Collections.Generic.List<Utils.HelperId>> item in addHelpers)
				for (int j = 0; j < item.Value.Count; j++)
					ini.SetString(section, string.Format(__Res.GetString("ConvertSett_AddHelpers_Fmt"), item.Key.Item1, item.Key.Item2), Enum.GetName(typeof(Utils.HelperId), item.Value[j]), j);
		}
		
		
		/// <summary>
		/// Writes the addHelpers entries into the fixed TaskInvoker_Convert_Section, in the same
		/// key and index format that SaveConvertSetting uses. Nothing is written when the map is
		/// null or empty.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		protected void OnFillConvertSettings(Utils.IniFile ini)
		{
			if (!addHelpers.IsNullOrEmpty())
				foreach (KeyValuePair<Tuple<Utils.FileType, Utils.FileType>, System.Collections.Generic.List<Utils.HelperId>> item in addHelpers)
					for (int j = 0; j < item.Value.Count; j++)
						ini.SetString(__Res.GetString("TaskInvoker_Convert_Section"), string.Format(__Res.GetString("ConvertSett_AddHelpers_Fmt"), item.Key.Item1, item.Key.Item2), Enum.GetName(typeof(Utils.HelperId), item.Value[j]), j);
		}
		
		
		/// <summary>
		/// Fills items with editable entries for task, convert and per-format options, reading each
		/// value from `from`. It does not touch the fields. The fallback values here mostly match
		/// the constructor defaults, so a missing key shows the same value that a fresh instance
		/// would use.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal void FillPropertyItems(Utils.Controls.PropertyItemList items, in Utils.IniFile from)
		{
			string taskSection = __Res.GetString("PropItems_Task_Section");
			string convertSection = __Res.GetString("PropItems_Convert_Section");
			string pdfSection = __Res.GetString("AdditionalSett_Pdf_Section");
			string zplSection = __Res.GetString("AdditionalSett_Zpl_Section");
			string excelSection = __Res.GetString("AdditionalSett_Excel_Section");
			string cadSection = __Res.GetString("AdditionalSett_Cad_Section");
			string docSection = __Res.GetString("AdditionalSett_Doc_Section");
			string txtSection = __Res.GetString("AdditionalSett_Txt_Section");
			string htmlSection = __Res.GetString("AdditionalSett_Html_Section");
			// Using a HashSet removes duplicate helper ids from the stored list before they are
			// handed to the multi-select.
			HashSet<Utils.HelperId> helpers = new HashSet<Utils.HelperId>();
			from.GetEnumList<Utils.HelperId>(taskSection, __Res.GetString("PropItems_Helpers"))?.ForEach(id => helpers.Add(id));
			items.AddEnumMultiSelect<Utils.HelperId>(null, taskSection, __Res.GetString("PropItems_Helpers"), T._(__Res.GetString("PropItems_Helpers_Label"), ""), System.Linq.Enumerable.ToList(helpers), null, null, true);
			items.AddPageRangePicker(null, taskSection, __Res.GetString("CommunicatorSrvr_Task_PageRange"), T._(__Res.GetString("PropItems_PageRange_Label"), ""), from.GetString(taskSection, __Res.GetString("CommunicatorSrvr_Task_PageRange"), __Res.GetString("FileFilter_RangeAll"), 0));
			// The stored resolution defaults to 300, the same as rasterizationResolution.
			items.AddLongUpDown(null, taskSection, __Res.GetString("CommunicatorSrvr_Task_Resolution"), T._(__Res.GetString("PropItems_Resolution_Label"), ""), from.GetInt(taskSection, __Res.GetString("CommunicatorSrvr_Task_Resolution"), 300, 0), 300L, 70L, 2048L, 150L, __Res.GetString("PropItems_Resolution_Unit"));
			items.AddPasswordListPicker(null, taskSection, __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"), T._(__Res.GetString("PropItems_SrcPswrds_Label"), ""), from.GetStringList(taskSection, __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"), null));
			// AtchsSorting defaults to 1 and is listed using the localized names of
			// SortAttachments.
			items.AddListBox((string)null, taskSection, __Res.GetString("CommunicatorSrvr_Task_AtchsSorting"), T._(__Res.GetString("PropItems_AtchsSorting_Label"), ""), from.GetInt(taskSection, __Res.GetString("CommunicatorSrvr_Task_AtchsSorting"), 1, 0), 1, Utils.LocalizedEnums.NamesOf<Utils.SortAttachments>(Utils.LocalizedEnums.GetNameOf_SortAttachments));
			items.AddTextEditorPicker(null, taskSection, __Res.GetString("CommunicatorSrvr_Task_MailTargetList"), T._(__Res.GetString("PropItems_MailTargetList_Label"), ""), from.GetStringList(taskSection, __Res.GetString("CommunicatorSrvr_Task_MailTargetList"), new List<string>() {""}));
			items.AddTextEditorPicker(null, taskSection, __Res.GetString("CommunicatorSrvr_Task_AtchsOnlyTypes"), T._(__Res.GetString("PropItems_AtchsOnlyTypes_Label"), ""), from.GetStringList(taskSection, __Res.GetString("CommunicatorSrvr_Task_AtchsOnlyTypes"), null));
			items.AddListBox((string)null, convertSection, __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), T._(__Res.GetString("PropItems_AtchsOperation_Label"), ""), from.GetInt(convertSection, __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), 1, 0), 1, Utils.LocalizedEnums.NamesOf<Utils.TreatAttachments>(Utils.LocalizedEnums.GetNameOf_TreatAttachments));
			items.AddBool(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileExplorerRun"), T._(__Res.GetString("PropItems_OutFileExplorerRun_Label"), ""), from.GetBool(convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileExplorerRun"), false, 0));
			items.AddBool(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_Grayscale"), T._(__Res.GetString("CommunicatorSrvr_Task_Grayscale"), ""), from.GetBool(convertSection, __Res.GetString("CommunicatorSrvr_Task_Grayscale"), false, 0));
			items.AddBool(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_RequestBarcodeMerge"), T._(__Res.GetString("PropItems_RequestBarcodeMerge_Label"), ""), from.GetBool(convertSection, __Res.GetString("CommunicatorSrvr_Task_RequestBarcodeMerge"), true, 0));
			// Both values feed a single picker, which shows the recurse flag and the root scan
			// directory list together.
			bool recurse = from.GetBool(convertSection, __Res.GetString("CommunicatorSrvr_Task_RecurseSubfolders"), true, 0);
			List<string> rootDirs = from.GetStringList(convertSection, __Res.GetString("CommunicatorSrvr_Task_RootScanDir"), null);
			items.AddRecurseSubfoldersPicker(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_RecurseSubfolders"), T._(__Res.GetString("PropItems_RecurseSubfolders_Label"), ""), recurse, __Res.GetString("CommunicatorSrvr_Task_RootScanDir"), rootDirs);
			// An absent OutFileOpers value reads as 0 and is cast to ExistingFileMode.
			// CreateNewFile is passed as a separate argument.
			items.AddEnum<Utils.ExistingFileMode>(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), T._(__Res.GetString("PropItems_OutFileOpers_Label"), ""), (Utils.ExistingFileMode)from.GetInt(convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), 0, 0), Utils.ExistingFileMode.CreateNewFile, null);
			items.AddPasswordEdit(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_MailSrcPswrd"), T._(__Res.GetString("PropItems_MailSrcPswrd_Label"), ""), from.GetString(convertSection, __Res.GetString("CommunicatorSrvr_Task_MailSrcPswrd"), "", 0));
			items.AddString(null, convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileName"), T._(__Res.GetString("PropItems_OutFileName_Label"), ""), from.GetString(convertSection, __Res.GetString("CommunicatorSrvr_Task_OutFileName"), __Res.GetString("FileNameTmpl_Full"), 0));
			List<Utils.FileType> defaultFormats = new List<Utils.FileType>()
				{
					Utils.FileType.Jpeg,
					Utils.FileType.Pdf,
					Utils.FileType.Png,
					Utils.FileType.Text,
					Utils.FileType.Tiff,
				}
			;
			// Only a null result falls back to defaultFormats here; an empty stored list is shown
			// as it is. defaultFormats is also passed to the multi-select.
			List<Utils.FileType> formats = Utils.Func.GetFileTypesList(from, convertSection, __Res.GetString("ConvertSett_ShownOutFormats"), fileInfo) ?? defaultFormats;
			items.AddEnumMultiSelect<Utils.FileType>(null, convertSection, __Res.GetString("ConvertSett_ShownOutFormats"), T._(__Res.GetString("PropItems_ShownOutFormats_Label"), ""), formats, defaultFormats, null, true);
			items.AddBool(null, pdfSection, __Res.GetString("AdditionalSett_DrawAnnotations"), T._(__Res.GetString("PropItems_DrawAnnotations_Label"), ""), from.GetBool(pdfSection, __Res.GetString("AdditionalSett_DrawAnnotations"), true, 0));
			items.AddString(null, pdfSection, __Res.GetString("AdditionalSett_PortfolioFilesSorting"), T._(__Res.GetString("PropItems_PortfolioFilesSorting_Label"), ""), from.GetString(pdfSection, __Res.GetString("AdditionalSett_PortfolioFilesSorting"), null, 0));
			// Both PDF page sizes fall back to the AdditionalSett_PdfPageSize_Default resource
			// string and are shown in inches. The CAD and text paper sizes below are shown in
			// millimetres.
			Utils.Paper.PD htmlPageSize = Utils.Paper.PD.FromIni(from, pdfSection, __Res.GetString("AdditionalSett_FromHtmlPageSize"), __Res.GetString("AdditionalSett_PdfPageSize_Default"));
			items.AddPaperSizePicker(null, pdfSection, __Res.GetString("AdditionalSett_FromHtmlPageSize"), T._(__Res.GetString("PropItems_FromHtmlPageSize_Label"), ""), htmlPageSize, Utils.Measurement.Unit.Inch, true);
			Utils.Paper.PD mailPageSize = Utils.Paper.PD.FromIni(from, pdfSection, __Res.GetString("AdditionalSett_FromMailPageSize"), __Res.GetString("AdditionalSett_PdfPageSize_Default"));
			items.AddPaperSizePicker(null, pdfSection, __Res.GetString("AdditionalSett_FromMailPageSize"), T._(__Res.GetString("PropItems_FromMailPageSize_Label"), ""), mailPageSize, Utils.Measurement.Unit.Inch, true);
			// The ZPL fallback values of 8, 4 and 6 match zpl_dpmm, zpl_Width and zpl_Height in
			// the constructor.
			items.AddInt(null, zplSection, __Res.GetString("AdditionalSett_DPmm"), T._(__Res.GetString("AdditionalSett_DPmm"), ""), from.GetInt(zplSection, __Res.GetString("AdditionalSett_DPmm"), 8, 0));
			items.AddFloat(null, zplSection, __Res.GetString("AdditionalSett_PaperWidth"), T._(__Res.GetString("AdditionalSett_PaperWidth"), ""), from.GetFloat(zplSection, __Res.GetString("AdditionalSett_PaperWidth"), 4m, 0));
			items.AddFloat(null, zplSection, __Res.GetString("AdditionalSett_PaperHeight"), T._(__Res.GetString("AdditionalSett_PaperHeight"), ""), from.GetFloat(zplSection, __Res.GetString("AdditionalSett_PaperHeight"), 6m, 0));
			items.AddString(null, zplSection, __Res.GetString("AdditionalSett_ProxyHost"), T._(__Res.GetString("PropItems_ProxyHost_Label"), ""), from.GetString(zplSection, __Res.GetString("AdditionalSett_ProxyHost"), "", 0));
			items.AddInt(null, zplSection, __Res.GetString("AdditionalSett_ProxyPort"), T._(__Res.GetString("PropItems_ProxyPort_Label"), ""), from.GetInt(zplSection, __Res.GetString("AdditionalSett_ProxyPort"), 0, 0));
			items.AddBool(null, excelSection, __Res.GetString("AdditionalSett_SplitWorksheets"), T._(__Res.GetString("PropItems_SplitWorksheets_Label"), ""), from.GetBool(excelSection, __Res.GetString("AdditionalSett_SplitWorksheets"), false, 0));
			// The Excel worksheet list falls back to one entry taken from the resource
			// TaskInvoker_cad_worksheetName_Default, just as the constructor sets it.
			items.AddTextEditorPicker(null, excelSection, __Res.GetString("AdditionalSett_WorksheetNames"), T._(__Res.GetString("PropItems_WorksheetNames_Label"), ""), from.GetStringList(excelSection, __Res.GetString("AdditionalSett_WorksheetNames"), new List<string>() {__Res.GetString("TaskInvoker_cad_worksheetName_Default")}));
			items.AddString(null, cadSection, __Res.GetString("AdditionalSett_WorksheetName"), T._(__Res.GetString("PropItems_WorksheetName_Label"), ""), from.GetString(cadSection, __Res.GetString("AdditionalSett_WorksheetName"), __Res.GetString("TaskInvoker_cad_worksheetName_Default"), 0));
			items.AddBool(null, cadSection, __Res.GetString("AdditionalSett_SplitWorksheets"), T._(__Res.GetString("PropItems_SplitWorksheets_Label"), ""), from.GetBool(cadSection, __Res.GetString("AdditionalSett_SplitWorksheets"), false, 0));
			items.AddBool(null, cadSection, __Res.GetString("AdditionalSett_SkipModelView"), T._(__Res.GetString("PropItems_SkipModelView_Label"), ""), from.GetBool(cadSection, __Res.GetString("AdditionalSett_SkipModelView"), false, 0));
			items.AddInt(null, cadSection, __Res.GetString("AdditionalSett_DefaultLineWeight"), T._(__Res.GetString("PropItems_DefaultLineWeight_Label"), ""), from.GetInt(cadSection, __Res.GetString("AdditionalSett_DefaultLineWeight"), -1, 0));
			items.AddPaperSizePicker(null, cadSection, __Res.GetString("AdditionalSett_PaperSizeLimit"), T._(__Res.GetString("PropItems_PaperSizeLimit_Label"), ""), Utils.Paper.PD.FromIni(from, cadSection, __Res.GetString("AdditionalSett_PaperSizeLimit"), __Res.GetString("TaskInvoker_Filter_SetPaperSizeLimit_Default")), Utils.Measurement.Unit.MM, false);
			items.AddBool(null, cadSection, __Res.GetString("AdditionalSett_TryUseSHXFonts"), T._(__Res.GetString("PropItems_TryUseSHXFonts_Label"), ""), from.GetBool(cadSection, __Res.GetString("AdditionalSett_TryUseSHXFonts"), true, 0));
			// A missing folder list is shown as a list holding one empty string, not as null.
			items.AddFolderListPicker(null, cadSection, __Res.GetString("AdditionalSett_SHXFontFolders"), T._(__Res.GetString("PropItems_SHXFontFolders_Label"), ""), from.GetStringList(cadSection, __Res.GetString("AdditionalSett_SHXFontFolders"), null) ?? new List<string>() {""});
			// Margins are stored as four indexed values under a single key: index 0 is left, 1 is
			// top, 2 is right and 3 is bottom. The variables are reused below for the text and
			// HTML margins.
			decimal left = from.GetFloat(cadSection, __Res.GetString("PropItems_PageMargins"), 0m, 0);
			decimal top = from.GetFloat(cadSection, __Res.GetString("PropItems_PageMargins"), 0m, 1);
			decimal right = from.GetFloat(cadSection, __Res.GetString("PropItems_PageMargins"), 0m, 2);
			decimal bottom = from.GetFloat(cadSection, __Res.GetString("PropItems_PageMargins"), 0m, 3);
			items.AddMarginsPicker(null, cadSection, __Res.GetString("PropItems_PageMargins"), T._(__Res.GetString("PropItems_PageMargins_Label"), ""), left, top, right, bottom);
			items.AddBool(null, docSection, __Res.GetString("AdditionalSett_PrintMarkups"), __Res.GetString("PropItems_PrintMarkups_Label"), from.GetBool(docSection, __Res.GetString("AdditionalSett_PrintMarkups"), false, 0));
			items.AddBool(null, docSection, __Res.GetString("AdditionalSett_ResetSeparatedFiles"), __Res.GetString("PropItems_ResetSeparatedFiles_Label"), from.GetBool(docSection, __Res.GetString("AdditionalSett_ResetSeparatedFiles"), false, 0));
			items.AddBool(null, docSection, __Res.GetString("AdditionalSett_ConversionSourceText"), __Res.GetString("PropItems_ConversionSourceText_Label"), from.GetBool(docSection, __Res.GetString("AdditionalSett_ConversionSourceText"), false, 0));
			// PrintMarkupsMode falls back to -1, which matches the default in
			// LoadAdditionalSettings.
			items.AddListBox((string)null, docSection, __Res.GetString("AdditionalSett_PrintMarkupsMode"), __Res.GetString("PropItems_PrintMarkupsMode_Label"), from.GetInt(docSection, __Res.GetString("AdditionalSett_PrintMarkupsMode"), -1, 0), -1, Utils.LocalizedEnums.NamesOf<Utils.DOCMarkupMode>(Utils.LocalizedEnums.GetNameOf_NL_DOCMarkupMode));
			// The code page falls back to -1 and is chosen from the encoding list supplied by
			// Tp_DataStructExtender.
			items.AddListBox((string)null, txtSection, __Res.GetString("AdditionalSett_CodePage"), T._(__Res.GetString("PropItems_CodePage_Label"), ""), from.GetInt(txtSection, __Res.GetString("AdditionalSett_CodePage"), -1, 0), -1, Utils.Controls.Tp_DataStructExtender.GetEncodingItems());
			// The font is read through Tp_Font.FromIni and added to items by
			// Tp_DataStructExtender.Set, instead of through an Add call.
			Utils.Controls.Tp_DataStructExtender.Set(Tp_Font.FromIni(from, txtSection, __Res.GetString("AdditionalSett_Font")), items, (string)null, txtSection, "");
			items.AddFloat(null, txtSection, __Res.GetString("AdditionalSett_LineSpacing"), T._(__Res.GetString("PropItems_LineSpacing_Label"), ""), from.GetFloat(txtSection, __Res.GetString("AdditionalSett_LineSpacing"), 0.15m, 0));
			items.AddPaperSizePicker(null, txtSection, __Res.GetString("AdditionalSett_PaperSize"), T._(__Res.GetString("PropItems_PaperSize_Label"), ""), Utils.Paper.PD.FromIni(from, txtSection, __Res.GetString("AdditionalSett_PaperSize"), __Res.GetString("AdditionalSett_TxtPaperSize_Default")), Utils.Measurement.Unit.MM, false);
			// Text margins fall back to 10, 8, 10 and 8, which matches txt_PageMargins in the
			// constructor.
			left = from.GetFloat(txtSection, __Res.GetString("PropItems_PageMargins"), 10m, 0);
			top = from.GetFloat(txtSection, __Res.GetString("PropItems_PageMargins"), 8m, 1);
			right = from.GetFloat(txtSection, __Res.GetString("PropItems_PageMargins"), 10m, 2);
			bottom = from.GetFloat(txtSection, __Res.GetString("PropItems_PageMargins"), 8m, 3);
			items.AddMarginsPicker(null, txtSection, __Res.GetString("PropItems_PageMargins"), T._(__Res.GetString("PropItems_PageMargins_Label"), ""), left, top, right, bottom);
			// HTML margins fall back to zero on every side, which matches the empty Tp_Margins in
			// the constructor.
			left = from.GetFloat(htmlSection, __Res.GetString("PropItems_PageMargins"), 0m, 0);
			top = from.GetFloat(htmlSection, __Res.GetString("PropItems_PageMargins"), 0m, 1);
			right = from.GetFloat(htmlSection, __Res.GetString("PropItems_PageMargins"), 0m, 2);
			bottom = from.GetFloat(htmlSection, __Res.GetString("PropItems_PageMargins"), 0m, 3);
			items.AddMarginsPicker(null, htmlSection, __Res.GetString("PropItems_PageMargins"), T._(__Res.GetString("PropItems_PageMargins_Label"), ""), left, top, right, bottom);
		}
		
		
		/// <summary>
		/// Adds this class's per-format fields, and then the helper entries, to the settings
		/// IniFile that the base class fills.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		protected override void OnFillLoadingSettings(Utils.IniFile ini)
		{
			// The base call comes first, so the base entries are in place before the
			// TaskInvoker_Settings_Section keys are added.
			base.OnFillLoadingSettings(ini);
			ini.SetString(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_worksheetName"), cad_worksheetName);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_splitWorksheets"), cad_splitWorksheets);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_skipModelView"), cad_skipModelView);
			// Paper sizes and margins write themselves through SetToIni and Set rather than
			// through a single IniFile call.
			cad_paperSizeLimit.SetToIni(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_paperSizeLimit"));
			ini.SetInt(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_defaultLineWeight"), cad_defaultLineWeight);
			cad_PageMargins.Set(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_cad_PageMargins"));
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_DOC_PrintMarkups"), doc_PrintMarkups);
			ini.SetInt(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_DOC_PrintMarkupsMode"), (int)doc_PrintMarkupsMode);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_DOC_ResetSeparatedFiles"), doc_ResetSeparatedFiles);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_ConversionSourceText"), filter_ConversionSourceText);
			ini.SetStringList(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_excel_WorksheetName"), excel_worksheetNames);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_excel_SplitWorksheets"), excel_splitWorksheets);
			ini.SetBool(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_pdf_DrawAnnotations"), pdf_DrawAnnotations);
			ini.SetString(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_pdf_PortfolioFilesSorting"), pdf_PortfolioFilesSorting);
			pdf_FromHtmlPageSize.SetToIni(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_pdf_FromHtmlPageSize"));
			pdf_FromMailPageSize.SetToIni(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_pdf_FromMailPageSize"));
			txt_Font.Set(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_Font"));
			ini.SetInt(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_Unicode"), txt_CodePage);
			ini.SetFloat(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_LineSpacing"), txt_LineSpacing);
			txt_PaperSize.SetToIni(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_PaperSize"));
			txt_PageMargins.Set(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_Margins"));
			ini.SetInt(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_zpl_DPmm"), zpl_dpmm);
			ini.SetFloat(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_zpl_PaperWidth"), zpl_Width);
			ini.SetFloat(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_zpl_PaperHeight"), zpl_Height);
			ini.SetString(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_zpl_ProxyHost"), zpl_ProxyHost);
			ini.SetInt(__Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_zpl_ProxyPort"), zpl_ProxyPort);
			html_PageMargins.Set(ini, __Res.GetString("TaskInvoker_Settings_Section"), __Res.GetString("TaskInvoker_Filter_HtmlMargins"));
			// The helper entries go into their own convert section, after all the values in the
			// settings section.
			OnFillConvertSettings(ini);
		}
		
		
		
		/// <summary>
		/// Reads the task-level fields after the base class has loaded its own settings from the
		/// same section.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public override void LoadCommunicatorSetting(Utils.IniFile ini, string section, bool iniFileReadenOk)
		{
			base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);
			// The defaults here match the constructor: 300, the FileFilter_RangeAll string, a list
			// holding one empty string, and sorting 1.
			rasterizationResolution = ini.GetInt(section, __Res.GetString("CommunicatorSrvr_Task_Resolution"), 300, 0);
			pageRange = ini.GetString(section, __Res.GetString("CommunicatorSrvr_Task_PageRange"), __Res.GetString("FileFilter_RangeAll"), 0);
			// With no stored passwords, srcPwd becomes null rather than an empty list.
			srcPwd = ini.GetStringList(section, __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"), null);
			mailTargetList = ini.GetStringList(section, __Res.GetString("CommunicatorSrvr_Task_MailTargetList"), new List<string>() {""});
			attachmentsOnlyTypes = ini.GetStringList(section, __Res.GetString("CommunicatorSrvr_Task_AtchsOnlyTypes"), null);
			// The stored integer is cast to SortAttachments without checking its range.
			attachmentsSorting = (Utils.SortAttachments)ini.GetInt(section, __Res.GetString("CommunicatorSrvr_Task_AtchsSorting"), 1, 0);
		}
		
		
		/// <summary>
		/// Writes the same task-level keys that LoadCommunicatorSetting reads, after the base class
		/// has saved its own.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public override void SaveCommunicatorSetting(Utils.IniFile ini, string section)
		{
			base.SaveCommunicatorSetting(ini, section);
			ini.SetInt(section, __Res.GetString("CommunicatorSrvr_Task_Resolution"), rasterizationResolution);
			ini.SetString(section, __Res.GetString("CommunicatorSrvr_Task_PageRange"), pageRange);
			ini.SetStringList(section, __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"), srcPwd);
			ini.SetStringList(section, __Res.GetString("CommunicatorSrvr_Task_MailTargetList"), mailTargetList);
			ini.SetStringList(section, __Res.GetString("CommunicatorSrvr_Task_AtchsOnlyTypes"), attachmentsOnlyTypes);
			// Unlike the other calls here, this call passes the index 0 and a null final argument
			// explicitly.
			ini.SetInt(section, __Res.GetString("CommunicatorSrvr_Task_AtchsSorting"), (int)attachmentsSorting, 0, null);
		}
		
		
		
		/// <summary>
		/// Reads the per-format options from their own sections, one section each for CAD, DOC,
		/// Excel, PDF, text, ZPL and HTML. Any key that is absent gets the same default as in the
		/// constructor. It is virtual, so a subclass can extend it.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public virtual void LoadAdditionalSettings(Utils.IniFile ini)
		{
			cad_worksheetName = ini.GetString(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_WorksheetName"), __Res.GetString("TaskInvoker_cad_worksheetName_Default"), 0);
			cad_splitWorksheets = ini.GetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SplitWorksheets"), false, 0);
			cad_skipModelView = ini.GetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SkipModelView"), false, 0);
			cad_tryUseSHXFonts = ini.GetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_TryUseSHXFonts"), true, 0);
			// With no stored list, cad_SHXFontFolders becomes null. SaveAdditionalSettings later
			// writes a null list as a single empty string.
			cad_SHXFontFolders = ini.GetStringList(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SHXFontFolders"), null);
			cad_paperSizeLimit = Utils.Paper.PD.FromIni(ini, __Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_PaperSizeLimit"), __Res.GetString("TaskInvoker_Filter_SetPaperSizeLimit_Default"));
			cad_defaultLineWeight = ini.GetInt(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_DefaultLineWeight"), -1, 0);
			// Get fills the existing margins object, with zero as the default for every side. This
			// needs the object created by the constructor.
			cad_PageMargins.Get(ini, __Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_PageMargins"), 0, 0, 0, 0);
			doc_PrintMarkups = ini.GetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_PrintMarkups"), false, 0);
			// An absent key gives -1, which is cast to DOCMarkupMode without a range check.
			doc_PrintMarkupsMode = (Utils.DOCMarkupMode)ini.GetInt(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_PrintMarkupsMode"), -1, 0);
			doc_ResetSeparatedFiles = ini.GetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_ResetSeparatedFiles"), false, 0);
			filter_ConversionSourceText = ini.GetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_ConversionSourceText"), false, 0);
			excel_worksheetNames = ini.GetStringList(__Res.GetString("AdditionalSett_Excel_Section"), __Res.GetString("AdditionalSett_WorksheetNames"), new List<string>() {__Res.GetString("TaskInvoker_cad_worksheetName_Default")});
			excel_splitWorksheets = ini.GetBool(__Res.GetString("AdditionalSett_Excel_Section"), __Res.GetString("AdditionalSett_SplitWorksheets"), false, 0);
			pdf_DrawAnnotations = ini.GetBool(__Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_DrawAnnotations"), true, 0);
			pdf_PortfolioFilesSorting = ini.GetString(__Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_PortfolioFilesSorting"), null, 0);
			pdf_FromHtmlPageSize = Utils.Paper.PD.FromIni(ini, __Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_FromHtmlPageSize"), __Res.GetString("AdditionalSett_PdfPageSize_Default"));
			pdf_FromMailPageSize = Utils.Paper.PD.FromIni(ini, __Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_FromMailPageSize"), __Res.GetString("AdditionalSett_PdfPageSize_Default"));
			// txt_Font is updated in place from the text section, with no defaults passed.
			txt_Font.Get(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_Font"));
			txt_CodePage = ini.GetInt(__Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_CodePage"), -1, 0);
			txt_LineSpacing = ini.GetFloat(__Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_LineSpacing"), 0.15m, 0);
			txt_PaperSize = Utils.Paper.PD.FromIni(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_PaperSize"), __Res.GetString("AdditionalSett_TxtPaperSize_Default"));
			// The text margin defaults of 10, 8, 10 and 8 follow the left, top, right, bottom
			// order.
			txt_PageMargins.Get(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_PageMargins"), 10, 8, 10, 8);
			zpl_dpmm = ini.GetInt(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_DPmm"), 8, 0);
			zpl_Width = ini.GetFloat(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_PaperWidth"), 4, 0);
			zpl_Height = ini.GetFloat(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_PaperHeight"), 6, 0);
			zpl_ProxyHost = ini.GetString(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_ProxyHost"), "", 0);
			zpl_ProxyPort = ini.GetInt(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_ProxyPort"), 0, 0);
			html_PageMargins.Get(ini, __Res.GetString("AdditionalSett_Html_Section"), __Res.GetString("AdditionalSett_PageMargins"), 0, 0, 0, 0);
		}
		
		/// <summary>
		/// Writes each per-format field back to the section and key that LoadAdditionalSettings
		/// reads. It is virtual, so a subclass can extend it.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public virtual void SaveAdditionalSettings(Utils.IniFile ini)
		{
			ini.SetString(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_WorksheetName"), cad_worksheetName);
			ini.SetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SplitWorksheets"), cad_splitWorksheets);
			ini.SetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SkipModelView"), cad_skipModelView);
			ini.SetBool(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_TryUseSHXFonts"), cad_tryUseSHXFonts);
			// A null folder list is written as a list holding one empty string, so the key is
			// still present in the file.
			ini.SetStringList(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_SHXFontFolders"), (cad_SHXFontFolders == null ? new List<string>() {""} : cad_SHXFontFolders));
			cad_paperSizeLimit.SetToIni(ini, __Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_PaperSizeLimit"));
			ini.SetInt(__Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_DefaultLineWeight"), cad_defaultLineWeight);
			cad_PageMargins.Set(ini, __Res.GetString("AdditionalSett_Cad_Section"), __Res.GetString("AdditionalSett_PageMargins"));
			ini.SetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_PrintMarkups"), doc_PrintMarkups);
			ini.SetInt(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_PrintMarkupsMode"), (int)doc_PrintMarkupsMode);
			ini.SetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_ResetSeparatedFiles"), doc_ResetSeparatedFiles);
			ini.SetBool(__Res.GetString("AdditionalSett_Doc_Section"), __Res.GetString("AdditionalSett_ConversionSourceText"), filter_ConversionSourceText);
			ini.SetStringList(__Res.GetString("AdditionalSett_Excel_Section"), __Res.GetString("AdditionalSett_WorksheetNames"), excel_worksheetNames);
			ini.SetBool(__Res.GetString("AdditionalSett_Excel_Section"), __Res.GetString("AdditionalSett_SplitWorksheets"), excel_splitWorksheets);
			ini.SetBool(__Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_DrawAnnotations"), pdf_DrawAnnotations);
			pdf_FromHtmlPageSize.SetToIni(ini, __Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_FromHtmlPageSize"));
			pdf_FromMailPageSize.SetToIni(ini, __Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_FromMailPageSize"));
			ini.SetString(__Res.GetString("AdditionalSett_Pdf_Section"), __Res.GetString("AdditionalSett_PortfolioFilesSorting"), pdf_PortfolioFilesSorting);
			txt_Font.Set(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_Font"));
			ini.SetInt(__Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_CodePage"), txt_CodePage);
			ini.SetFloat(__Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_LineSpacing"), txt_LineSpacing);
			txt_PaperSize.SetToIni(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_PaperSize"));
			txt_PageMargins.Set(ini, __Res.GetString("AdditionalSett_Txt_Section"), __Res.GetString("AdditionalSett_PageMargins"));
			ini.SetInt(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_DPmm"), zpl_dpmm);
			ini.SetFloat(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_PaperWidth"), zpl_Width);
			ini.SetFloat(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_PaperHeight"), zpl_Height);
			ini.SetString(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_ProxyHost"), zpl_ProxyHost);
			ini.SetInt(__Res.GetString("AdditionalSett_Zpl_Section"), __Res.GetString("AdditionalSett_ProxyPort"), zpl_ProxyPort);
			html_PageMargins.Set(ini, __Res.GetString("AdditionalSett_Html_Section"), __Res.GetString("AdditionalSett_PageMargins"));
		}
		
		/// <summary>
		/// Returns null when there is no Jpeg entry, or when the entry is not a Jpeg_SaveSettings,
		/// because the `as` cast yields null on a type mismatch.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal Jpeg_SaveSettings GetJpegSaveSettings()
		{
			return ofms.ContainsKey(Utils.FileType.Jpeg) ? ofms[Utils.FileType.Jpeg] as Jpeg_SaveSettings : null;
		}
		
		
		/// <summary>
		/// ConvertFile uses this with `?.`, so a missing Pdf entry simply skips the extended PDF
		/// save.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal Pdf_SaveSettings GetPdfSaveSettings()
		{
			return ofms.ContainsKey(Utils.FileType.Pdf) ? ofms[Utils.FileType.Pdf] as Pdf_SaveSettings : null;
		}
		
		/// <summary>
		/// Sets every option to its default. It also creates the lists, the map and the helper
		/// objects that LoadConvertSetting and LoadAdditionalSettings change in place instead of
		/// replacing.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public TaskInvoker() : base()
		{
			appInfo = new Utils.AppsInfo();
			fileInfo = new Utils.FilesInfo();
			rasterizationResolution = 300;
			pageRange = __Res.GetString("FileFilter_RangeAll");
			mailTargetList = new List<string>() {""};
			attachmentsSorting = Utils.SortAttachments.Name;
			addHelpers = new Dictionary<Tuple<Utils.FileType, Utils.FileType>, List<Utils.HelperId>>();
			outFileNameTemplate = __Res.GetString("FileNameTmpl_Full");
			convertAttachments = Utils.TreatAttachments.Separate;
			ocrLanguages = new List<Utils.OCRLanguage>();
			mailSourcePassword = "";
			requestBarcodeMerge = true;
			recurseSubfolders = true;
			cad_tryUseSHXFonts = true;
			// The text paper size below follows the same pattern, with A4 as its format.
			cad_paperSizeLimit = new Utils.Paper.PD(Utils.Paper.Format.A3, -1.0m, -1.0m);
			cad_defaultLineWeight = -1;
			cad_worksheetName = __Res.GetString("TaskInvoker_cad_worksheetName_Default");
			cad_PageMargins = new Tp_Margins();
			doc_PrintMarkupsMode = Utils.DOCMarkupMode.AsIs;
			excel_worksheetNames = new List<string>() {__Res.GetString("TaskInvoker_cad_worksheetName_Default")};
			zpl_dpmm = 8;
			zpl_Width = 4.0m;
			zpl_Height = 6.0m;
			zpl_ProxyHost = "";
			txt_Font = new Tp_Font();
			txt_CodePage = -1;
			txt_LineSpacing = 0.15m;
			txt_PaperSize = new Utils.Paper.PD(Utils.Paper.Format.A4, -1.0m, -1.0m);
			// Left and right are 10 and top and bottom are 8. The load and fill methods use the
			// same values as defaults.
			txt_PageMargins = new Tp_Margins() {left = 10, top = 8, right = 10, bottom = 8};
			pdf_DrawAnnotations = true;
			// The PDF page sizes use the parameterless PD constructor, while the CAD and text
			// sizes name a format.
			pdf_FromHtmlPageSize = new Utils.Paper.PD();
			pdf_FromMailPageSize = new Utils.Paper.PD();
			html_PageMargins = new Tp_Margins();
			shownOutFormats = new List<Utils.FileType>();
			// Tiff, Text and Png are absent from this map, so ConvertFile handles them in its
			// switch. Adding one of them here would send its options through
			// FormatSaveSettings.Save instead.
			ofms = new Dictionary<Utils.FileType, FormatSaveSettings>()
				{
					{ Utils.FileType.DocX, new DocX_SaveSettings() },
					{ Utils.FileType.Gif, new Gif_SaveSettings() },
					{ Utils.FileType.Jpeg, new Jpeg_SaveSettings() },
					{ Utils.FileType.Pdf, new Pdf_SaveSettings() },
					{ Utils.FileType.Xps, new Xps_SaveSettings() },
				}
			;
			pngColorspace = Utils.PixelType.PT_RGB_24;
			tiffColorspace = Utils.PixelType.PT_RGB_24;
			tiffCompression = Utils.TiffCompression.cmprsAuto;
			tiffMultipage = Utils.MultipageType.AsIs;
			tiffInsertTo = -1;
			tiffDithering = true;
			textMultipage = Utils.MultipageType.AsIs;
		}
		
		
		/// <summary>
		/// Chooses the compression code that ConvertFile sends, based on tiffCompression and
		/// tiffColorspace.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private int GetTiffCompression()
		{
			Utils.TiffCompression compression = tiffCompression;
			int code = (int)compression;
			// cmprsAuto, or a code outside 2 to 8 that is not cmprsFlate, gives 4 for PT_MONO and
			// 8 for any other pixel type. For example, a code of 1 with PT_RGB_24 returns 8.
			if ((compression == Utils.TiffCompression.cmprsAuto) || ((code < 2 || code > 8) && (compression != Utils.TiffCompression.cmprsFlate)))
				return tiffColorspace == Utils.PixelType.PT_MONO ? 4 : 8;
			// A monochrome image set to a JPEG compression gets 4 instead. A colour image set to a
			// fax compression gets 8 instead.
			if (tiffColorspace == Utils.PixelType.PT_MONO)
			{
				if (IsJpegCompression())
					return 4;
			}
			else if (IsFaxCompression())
				return 8;
			// Any other pairing is sent as the integer value of tiffCompression.
			return (int)tiffCompression;
		}
		
		
		/// <summary>
		/// True only for the three fax compressions: cmprsFAX_MH, cmprsFAX_T4 and cmprsFAX_T6.
		/// GetTiffCompression uses it for colour images.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool IsFaxCompression()
		{
			return (tiffCompression == Utils.TiffCompression.cmprsFAX_MH) || (tiffCompression == Utils.TiffCompression.cmprsFAX_T4) || (tiffCompression == Utils.TiffCompression.cmprsFAX_T6);
		}
		
		
		/// <summary>
		/// True only for cmprsOJPEG and cmprsJPEG. GetTiffCompression uses it only when the pixel
		/// type is PT_MONO.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool IsJpegCompression()
		{
			return (tiffCompression == Utils.TiffCompression.cmprsOJPEG) || (tiffCompression == Utils.TiffCompression.cmprsJPEG);
		}
	}
}
