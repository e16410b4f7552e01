using System;
using System.Collections.Generic;
using System.Linq;

using Utils;
using CaldaZa.ITaskProc;
using TaskProcessor;
using TaskProcessor.Communicator;

namespace TaskLauncher
{
    /// <summary>
    /// The app's info commands (TaskProcessor.Communicator.Communicator): the command in the
    /// "__hid_cmd__" entry of the unnamed section, with filepath, srcPwd and, for a file inside an
    /// archive, archive beside it. Counts are answered in [Extractor] under the command's name,
    /// attachments in [file_&lt;n&gt;] sections, metadata in a section named by its kind ("MSG"); a
    /// list read from Excel goes to the file the query names (ExcelFileList).
    /// </summary>
    public partial class MainWindow
    {
        const string NCMD_GET_FILE_METADATA = Communicator.NCMD_GET_FILE_METADATA;
        const string NCMD_GET_ATTACHMENTS = Communicator.NCMD_GET_ATTACHMENTS;
        const string NCMD_GET_PAGE_COUNT = Communicator.NCMD_GET_PAGE_COUNT;
        const string NCMD_GET_PAGE_COUNT2 = Communicator.NCMD_GET_PAGE_COUNT2;
        const string NCMD_GET_FROM_XLS = Communicator.NCMD_GET_FROM_XLS;

        /// <summary>
        /// The command of an info query, or "" when the query is not one. It is read from the
        /// text, since IniFile takes only entry names that start with a letter or a digit.
        /// </summary>
        static string GetCommand(string query)
        {
            const string key = "__hid_cmd__=";
            foreach (string line in query.Split('\n')) {
                string l = line.Trim();
                if (l.StartsWith(key))
                    return l.Substring(key.Length).Trim().Trim('"');
            }
            return "";
        }

        /// <summary>
        /// The app's format query ([GENERAL] cmdName=formats, format_0, format_1 ... the output
        /// types it shows): each format_N comes back listing the input types that convert to it.
        /// </summary>
        ERetcode RunFormatsCommand(IniFile ini, ref string result)
        {
            var dstFormats = new List<FileType>();
            for (int id = 0; ini.EntryExists("GENERAL", "format_" + id, 0); id++)
                dstFormats.Add((FileType)ini.GetInt("GENERAL", "format_" + id, (int)FileType.Unknown));
            ERetcode rc = Cfw.GetConversionsForFormatList(dstFormats, out List<List<FileType>> srcFormats);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            for (int id = 0; id < srcFormats.Count; id++)
                res.SetIntList("GENERAL", "format_" + id, srcFormats[id].Cast<int>().ToList());
            result = res.ToString();
            return rc;
        }

        /// <summary>
        /// The app's print command (TaskProcessor.Communicator.Printer.PrintFile, its section and
        /// key names from the Tags holder): the file (taken out of archpath first when given), page
        /// range, resolution, cover page flag, passwords, tray and the print settings (PrintQuery.SetPrintQuery)
        /// go to [Query] for PrintWrapper,
        /// whose printed files come back as Tags.files and one Tags.File_Array section each.
        /// </summary>
        ERetcode RunPrintCommand(IniFile ini, ref string result, ref string errorDetails)
        {
            string filepath = ini.GetString(Tags.Command, Tags.filepath, "");
            string archive = ini.GetString(Tags.Command, Tags.archpath, "");
            var srcPwd = ini.GetStringList(Tags.Command, Tags.filePwd);
            string tempFolder = null;
            try {
                string printed = filepath;
                if (!archive.IsNullOrEmpty()) {
                    tempFolder = Func.GetUniqueFolder(tempFolderPath, "prc", true);
                    ERetcode xrc = Archive.ExtractFileTo(archive, filepath, tempFolder, out printed, srcPwd);
                    if (xrc != ERetcode.rc_Ok)
                        return xrc;
                }
                ini.SetString(Common.sn_Query, Common.en_Filepath, printed);
                string pageRange = ini.GetString(Tags.Command, Tags.pageRange, "");
                ini.SetString(Common.sn_Query, Common.en_PageRange, pageRange.IsNullOrEmpty() ? "all" : pageRange);
                ini.SetInt(Common.sn_Query, Common.en_RasterizationResolution, ini.GetInt(Tags.Command, Tags.rasterizationResolution, 300));
                ini.SetBool(Common.sn_Query, Common.en_PrintCoverPage, ini.GetBool(Tags.Command, Tags.printCoverPage, false));
                ini.SetStringList(Common.sn_Query, Common.en_SrcPwd, srcPwd);
                PrintQuery.SetPrintQuery(ini);

                string printResult = "";
                ERetcode rc = Pw.PrintFile(ini, ref printResult, ref errorDetails);
                var pr = new IniFile();
                pr.LoadFromString(printResult);
                var res = new IniFile();
                res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
                int count = pr.GetInt(Common.sn_Result, "PrintedFiles", 0);
                res.SetInt(Tags.Result, Tags.files, count);
                for (int i = 0; i < count; i++) {
                    string path = pr.GetString("F_" + i, "Path", "");
                    // The file taken out of the archive is reported under the name the app sent.
                    res.SetString(Tags.File_Array + i, Tags.printedFilepath, path == printed ? filepath : path);
                    res.SetInt(Tags.File_Array + i, Tags.filetype, pr.GetInt("F_" + i, "Type", (int)FileType.Unknown));
                }
                result = res.ToString();
                return rc;
            }
            finally {
                Func.DeleteFolder(tempFolder);
            }
        }

        /// <summary>
        /// The app's print of a file list as one job (SinglePrintJob.Print through Printer.PrintFileList):
        /// the files of the FILE_&lt;n&gt; sections, in order, with the command's print settings and the
        /// section's own (copies, duplex, page range, tray ... as for [params], PrintQuery.SetFileSettings);
        /// a file marked so is deleted once printed. The printed files come back as
        /// Tags.printedFiles and one Tags.File_Array entry each (path, type, colour).
        /// </summary>
        ERetcode RunPrintListCommand(IniFile ini, ref string result, ref string errorDetails)
        {
            PrintQuery.SetPrintQuery(ini);
            ini.SetInt(Common.sn_Query, Common.en_RasterizationResolution, ini.GetInt(Tags.Command, Tags.rasterizationResolution, 300));
            ini.SetInt(Common.sn_Query, "PrintAttachments", (int)PrintAttachments.Ignore);
            ini.SetBool(Common.sn_Query, Common.en_PrintCoverPage, false);
            var res = new IniFile();
            ERetcode rc = ERetcode.rc_Ok;
            int printed = 0;
            int count = ini.GetInt(SinglePrintJob.MAIL_INFO_SECTION, SinglePrintJob.START_JOB_UID, 0);
            for (int n = 0; n < count && rc == ERetcode.rc_Ok; n++) {
                string section = "FILE_" + n;
                string file = ini.GetString(section, SinglePrintJob.FILE_NAME, "");
                // Each file starts from the command's settings; its own stand in its section.
                IniFile query = ini.Clone();
                query.SetString(Common.sn_Query, Common.en_Filepath, file);
                PrintQuery.SetFileSettings(query, section);
                string printResult = "";
                rc = Pw.PrintFile(query, ref printResult, ref errorDetails);
                if (rc == ERetcode.rc_Ok) {
                    string source = ini.GetString(section, SinglePrintJob.SOURCE_FILE_NAME, LongPath.GetFileName(file));
                    res.SetString(Tags.Result, Tags.File_Array + printed, source, 0);
                    res.SetInt(Tags.Result, Tags.File_Array + printed, (int)GetType(source), 1);
                    res.SetInt(Tags.Result, Tags.File_Array + printed++, 0, 2);
                }
                if (ini.GetBool(section, SinglePrintJob.DELETE_AFTER_PRINT, false))
                    Func.DeleteFile(file);
            }
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            res.SetInt(Tags.Result, Tags.printedFiles, printed);
            result = res.ToString();
            return rc;
        }

        /// <summary>
        /// The app's conversion (TaskInvoker.ConvertFile, its section and key names from the __Res
        /// holder): the file (taken out of its archive first when given) goes to [Query] for
        /// ConvertFile with the options under ConvertFileWrapper's names; the output files come back
        /// in [PRINT_CONDUCTOR_SECTION] as RESULT_FILE and RESULT_FILES&lt;n&gt;, the attachments they
        /// came from as SOURCE_FILES&lt;n&gt;.
        /// </summary>
        ERetcode RunConvertCommand(IniFile ini, ref string result, ref string errorDetails)
        {
            string rq = __Res.GetString("TaskIni_rqst_Section");
            string filepath = ini.GetString(rq, __Res.GetString("CommunicatorSrvr_Task_SrcFile"), "");
            string archive = ini.GetString(rq, __Res.GetString("CommunicatorSrvr_Task_SrcArchive"), "");
            var srcPwd = ini.GetStringList(rq, __Res.GetString("CommunicatorSrvr_Task_SrcPswrds"));
            string tempFolder = null;
            try {
                string converted = filepath;
                if (!archive.IsNullOrEmpty()) {
                    tempFolder = Func.GetUniqueFolder(tempFolderPath, "cnv", true);
                    ERetcode xrc = Archive.ExtractFileTo(archive, filepath, tempFolder, out converted, srcPwd);
                    if (xrc != ERetcode.rc_Ok)
                        return xrc;
                }
                ini.SetString(Common.sn_Query, Common.en_Filepath, converted);
                ini.SetStringList(Common.sn_Query, Common.en_SrcPwd, srcPwd);
                ini.SetFileType(Common.sn_Query, Common.en_OutFormat, fileInfo, ini.GetFileType(rq, __Res.GetString("CommunicatorSrvr_Task_OutFileType"), fileInfo));
                string[,] names = {
                    { rq, __Res.GetString("CommunicatorSrvr_Task_OutputDir"), Common.en_OutFolder },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_PageRange"), Common.en_PageRange },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_Resolution"), Common.en_RasterizationResolution },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_AtchsOperation"), "ConvertAttachments" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_Grayscale"), "Grayscale" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_OutFileOpers"), "ExistingFileActions" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifMultipage"), "MultipageType" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TxtMultipage"), "MultipageType" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TxtOcr"), "Ocr" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifMergeFile"), "CombineFile" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifMergeNum"), "InsertTo" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifColormode"), "PixelType" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifCompression"), "Compression" },
                    { rq, __Res.GetString("CommunicatorSrvr_Task_TifDithering"), "Dithering" },
                };
                PrintQuery.Set(ini, names);
                ini.SetIntList(Common.sn_Query, "OCRLanguages", ini.GetIntList(rq, __Res.GetString("CommunicatorSrvr_Task_OutOcrLanguages")));
                // The output name template is left to ConvertFileWrapper's own: the app's default
                // is a hidden string, which would name every output alike.
                var outFiles = new List<string>();
                ERetcode rc = ConvertFile(ini, outFiles, ref errorDetails, out List<Archive.Entry> extracted);
                var res = new IniFile();
                res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
                if (outFiles.Count > 0)
                    res.SetString(Printer.PRINT_CONDUCTOR_SECTION, SinglePrintJob.RESULT_FILE, outFiles[0]);
                for (int i = 0; i < outFiles.Count; i++)
                    res.SetString(Printer.PRINT_CONDUCTOR_SECTION, SinglePrintJob.RESULT_FILES + i, outFiles[i]);
                for (int i = 0; extracted != null && i < extracted.Count; i++)
                    res.SetString(Printer.PRINT_CONDUCTOR_SECTION, SinglePrintJob.SOURCE_FILES + i, extracted[i].path);
                result = res.ToString();
                return rc;
            }
            finally {
                Func.DeleteFolder(tempFolder);
            }
        }

        /// <summary>
        /// The app's question which helpers print each file type (Printer.TryLoadInfo): PrintWrapper's
        /// answer, under the app's names (Tags.File_Array + type, Tags.All_Possible_Apps_Type).
        /// </summary>
        ERetcode RunPrintHelpersCommand(ref string result, ref string errorDetails)
        {
            string formats = "";
            ERetcode rc = Pw.GetPrintFormats(new IniFile(), ref formats, ref errorDetails);
            var pr = new IniFile();
            pr.LoadFromString(formats);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            foreach (string name in pr.EnumNames(Common.sn_Result, "F_") ?? new List<string>())
                if (name.StartsWith("F_"))
                    res.SetStringList(Tags.Result, Tags.File_Array + name.Substring(2), pr.GetStringList(Common.sn_Result, name));
            res.SetStringList(Tags.Result, Tags.All_Possible_Apps_Type, pr.GetStringList(Common.sn_Result, "AllPossibleApps"));
            result = res.ToString();
            return rc;
        }

        ERetcode RunCommand(string cmd, IniFile ini, ref string result, ref string errorDetails)
        {
            string filepath = ini.GetString("", "filepath", "");
            var srcPwd = ini.GetStringList("", "srcPwd");
            var res = new IniFile();
            ERetcode rc;
            switch (cmd) {
                case NCMD_GET_ATTACHMENTS:
                    rc = ListAttachments(filepath, srcPwd, res);
                    break;
                case NCMD_GET_FILE_METADATA: {
                    var q = new IniFile();
                    q.SetString(Common.sn_Query, Common.en_Filepath, filepath);
                    q.SetStringList(Common.sn_Query, Common.en_SrcPwd, srcPwd);
                    rc = GetFileMetadata(q, out List<FileMetadataBase> metadata, ref errorDetails);
                    WriteMetadata(metadata, res);
                    // The app reads a mail's delivery time from [MailMetadata] DeliveryTime.
                    if (res.EntryExists("MSG", "MSG.MessageDeliveryTime"))
                        res.SetString("MailMetadata", "DeliveryTime", res.GetString("MSG", "MSG.MessageDeliveryTime", ""));
                    break;
                }
                case NCMD_GET_PAGE_COUNT:
                case NCMD_GET_PAGE_COUNT2:
                    rc = CountPages(filepath, ini.GetString("", "archive", ""), srcPwd, cmd == NCMD_GET_PAGE_COUNT2, res);
                    break;
                case NCMD_GET_FROM_XLS:
                    // The list goes to the file the query names (outIniFilepath).
                    rc = ExcelFileList.Convert(ini, ref errorDetails);
                    break;
                default:
                    errorDetails += "Unknown command \"" + cmd + "\"";
                    return ERetcode.rc_UndefinedAction;
            }
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            result = res.ToString();
            return rc;
        }

        /// <summary>
        /// The files inside an archive, or the attachments CaldaZa lists in a mail, PDF or mail
        /// store: relpath, bytes, time and mail (delivery) time as DateTime.ToBinary.
        /// </summary>
        ERetcode ListAttachments(string filepath, List<string> srcPwd, IniFile res)
        {
            var files = new List<Archive.Entry>();
            ERetcode rc;
            FileType ft = GetType(filepath);
            if (FilesInfo.IsArchive(ft)) {
                rc = Archive.GetFiles(filepath, out List<Archive.Entry> entries);
                if (entries != null)
                    files = entries;
            }
            else if (FilesInfo.CanHasAttachments(ft)) {
                var de = new GetInfo_DataExchange { sFile = filepath, nMode = EGetInfoMode.GetEmbeddedFilesList };
                de.saPassword.UnionWithCheckNull(srcPwd);
                log.ClearTPLog();
                rc = (ERetcode)tpImpl.GetDocInfo(ref de);
                log.AppendTPLog(rc);
                foreach (CFileData fd in de.saEmbeddedFilesList)
                    files.Add(new Archive.Entry {
                        path = fd.m_sFileName, size = fd.m_nFileSize, lastModifiedTime = fd.m_dtModified,
                        mailDeliveryTime = fd.m_dtDelivered == default(DateTime) ? (DateTime?)null : fd.m_dtDelivered
                    });
            }
            else
                rc = ERetcode.rc_UnsupportedFileType;
            res.SetInt("Extractor", NCMD_GET_ATTACHMENTS, files.Count);
            for (int i = 0; i < files.Count; i++) {
                string section = string.Format("file_{0}", i);
                res.SetString(section, "relpath", files[i].path);
                res.SetString(section, "bytes", files[i].size.ToString());
                if (files[i].lastModifiedTime.HasValue)
                    res.SetString(section, "time", files[i].lastModifiedTime.Value.ToBinary().ToString());
                if (files[i].mailDeliveryTime.HasValue)
                    res.SetString(section, "mail", files[i].mailDeliveryTime.Value.ToBinary().ToString());
            }
            return rc;
        }

        /// <summary>The entries of each metadata kind go to the section of its name (FileMetadataMSG: [MSG]).</summary>
        static void WriteMetadata(List<FileMetadataBase> metadata, IniFile res)
        {
            if (metadata == null)
                return;
            foreach (var m in metadata.OfType<FileMetadataMSG>())
                if (m.info != null)
                    foreach (var kv in m.info)
                        res.SetString("MSG", kv.Key, kv.Value);
        }

        /// <summary>
        /// CaldaZa counts the pages of filepath (first taken out of archive when one is given);
        /// with colour, the colour and grey pages too.
        /// </summary>
        ERetcode CountPages(string filepath, string archive, List<string> srcPwd, bool colour, IniFile res)
        {
            string tempFolder = null;
            try {
                if (!archive.IsNullOrEmpty()) {
                    tempFolder = Func.GetUniqueFolder(tempFolderPath, "cnt", true);
                    ERetcode xrc = Archive.ExtractFileTo(archive, filepath, tempFolder, out string extracted, srcPwd);
                    if (xrc != ERetcode.rc_Ok)
                        return xrc;
                    filepath = extracted;
                }
                var de = new GetInfo_DataExchange { sFile = filepath, nMode = colour ? EGetInfoMode.GetPages | EGetInfoMode.GetColorPages : EGetInfoMode.GetPages };
                de.saPassword.UnionWithCheckNull(srcPwd);
                log.ClearTPLog();
                ERetcode rc = (ERetcode)tpImpl.GetDocInfo(ref de);
                log.AppendTPLog(rc);
                res.SetInt("Extractor", NCMD_GET_PAGE_COUNT, de.nPages);
                if (colour) {
                    res.SetInt("Extractor", "colorpagecount", de.nColorPages);
                    res.SetInt("Extractor", "bwpagecount", de.nGrayPages);
                }
                return rc;
            }
            finally {
                Func.DeleteFolder(tempFolder);
            }
        }
    }
}
