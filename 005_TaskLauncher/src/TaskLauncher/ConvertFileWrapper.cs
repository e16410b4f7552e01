/*
 * Plans and runs file conversions through external helpers reached via mw.tpImpl. The constructor
 * asks each enabled helper which formats it reads and writes, and keeps one Codec per helper that
 * answers. For a job, Convert prepares the ini, and Convert1 then gets a list of alternative
 * chains from BuildCodecChain. Each chain is a sequence of groups of interchangeable codecs, and
 * Convert1 runs the chains until one completes, passing each group's outputs to the next group
 * through temp folders. Attachments are then extracted and converted on the same path. CanConvert
 * and the GetConversions methods reuse the routing table without a job ini.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;
using System.Diagnostics;

using Utils;
using CaldaZa.ITaskProc;



namespace TaskLauncher
{
    /**
     * A collection of helpers capable of conversions from one file format to another.
     * If multi-step conversion is required the helpers are linked into a chain.
*/
    public partial class ConvertFileWrapper
    {
        /// <summary>
        /// Set once from the application's main window. Every helper call, log line, console
        /// message and temp path goes through it, so the wrapper can only be built once
        /// Application.Current.MainWindow is a MainWindow.
        /// </summary>
        private MainWindow mw;
        private MainWindow.TPLog log;
        private Utils.Console con;

        /// <summary>
        /// The same helperInfo object is reused for every helper. procedureID is set again at the
        /// top of each try, so that one helper's OCR fallback does not carry over to the next
        /// helper.
        /// </summary>
        public ConvertFileWrapper() : base()
        {
            mw = Application.Current.MainWindow as MainWindow;
            log = mw.log;
            con = mw.con;

            CHelperInfo helperInfo = new CHelperInfo();

            helperInfo.procedureID = EProcID.ConvertFile;
            // Get codecs from helpers.
            // The metadata of a codec provides a list of supported source formats and destination formats.
            foreach(EHelperID helper in Enum.GetValues(typeof(EHelperID))) {
                // Unknown is a placeholder value and is skipped. Helpers listed in
                // mw.disabledHelpers are never queried, so they get no Codec and can never appear
                // in a chain.
                if (helper == (EHelperID)HelperId.Unknown || mw.disabledHelpers.Contains(helper))
                    continue;

                ERetcode rc = ERetcode.rc_UndefinedError;
                try {
                    helperInfo.procedureID = EProcID.ConvertFile;
                    // Each helper is first asked for its ConvertFile info. rc_UnsupportedFeature
                    // makes the constructor ask again for OCR info, so OCR-only helpers still
                    // register their formats. A Codec built from either answer starts with procId
                    // ConvertFile, and AddOCRStep switches its copies to OCR.
                    rc = (ERetcode)mw.tpImpl.GetHelperInfo(helper, ref helperInfo);
                    if (rc == ERetcode.rc_UnsupportedFeature) {
                        helperInfo.procedureID = (EProcID)ProcId.OCR;
                        rc = (ERetcode)mw.tpImpl.GetHelperInfo(helper, ref helperInfo);
                    }
                }
                catch (Exception ex) {
                    // A helper that throws is reported on the console and skipped, and
                    // construction goes on with the remaining helpers.
                    con.Error(string.Format("Helper {0} failed; {1}\n", helper, ex.Message));
                    continue;
                }
                if (rc == ERetcode.rc_Ok) {
                    // A helper is registered only if it reports at least one source format and a
                    // non-null destination list. Otherwise both lists are printed in a warning,
                    // for example src=(Pdf,Tiff), dst=null.
                    if (!helperInfo.srcFilesList.IsNullOrEmpty() && helperInfo.dstFilesList != null)
                        codecs.Add(new Codec(helperInfo.srcFilesList, helperInfo.dstFilesList, helper));
                    else
                        con.Warning(string.Format("Helper \"{0}\": src={1}, dst={2}\n", helper, FilesList2Str(helperInfo.srcFilesList), FilesList2Str(helperInfo.dstFilesList)));
                }
                else {
                    // Any return code other than rc_Ok is printed with its text, and the helper is
                    // left out of codecs.
                    con.Warning(String.Format("Helper \"{0}\": rc={1}\n", helper, Func.GetErrorCodeString(rc)));
                }
            }
        }

        /// <summary>
        /// Formats a format list for the constructor's warnings: null gives "null", an empty list
        /// gives "empty", and a list holding Pdf and Tiff gives "(Pdf,Tiff)".
        /// </summary>
        private static string FilesList2Str(List<EFileType> flist)
        {
            if (flist == null)
                return "null";
            else if (flist.Count == 0)
                return "empty";
            string s = "(";
            foreach (EFileType f in flist) {
                s += f;
                if (f != flist.Last())
                    s += ",";
            }
            s += ")";
            return s;
        }

        /*********************************** Conversion **********************************/

        public ERetcode ConvertAttachments(IniFile ini, string filepath, string combineFile,
          FileType srcf, TreatAttachments ta, int attCount, List<string> commonOutFilesList,
          ref string errorDetails, out List<Archive.Entry> p_extractedFiles)
        {
            // Called by Convert after the main file has converted. It extracts the attachments of
            // filepath into a fresh temp folder, converts each one with Convert1 and appends the
            // output names to commonOutFilesList. The first failing attachment stops the loop and
            // its code is returned, while outputs already added stay in the list.
            mw.log.Info($"Found {attCount} attachment(s), Action=\"{ta}\". Try to convert:\n");
            p_extractedFiles = null;

            // Create temp folder for attachments
            string tmpAttFolder = Func.GetUniqueFolder(mw.tempFolderPath, "att", true);
            // rc starts at rc_Ok. An exception inside the try is caught without a message, so the
            // method then returns whatever rc held at that moment.
            ERetcode rc = ERetcode.rc_Ok;
            try {

                // A separate ini drives the extraction. It points at the source and the temp
                // folder, copies only the include and exclude masks and the source passwords from
                // the job ini, and asks for nested archives and attachments to be unpacked as
                // well.
                IniFile attIni = new IniFile();
                attIni.SetString("Query", "Filepath", filepath);
                attIni.SetString("Query", "OutFolder", tmpAttFolder);
                attIni.CopyEntryFrom(ini, "Query", "ExtractIncludeMask");
                attIni.CopyEntryFrom(ini, "Query", "ExtractExcludeMask");
                attIni.CopyEntryFrom(ini, "Query", "SrcPwd");
                attIni.SetBool("Query", "ExtractNestedArchives", true);
                attIni.SetBool("Query", "ExtractAttachments", true);

                // Extract attachments from src file:
                List<Archive.Entry> alist;
                rc = mw.ExtractContent(attIni, out alist);
                // A source type the extractor does not handle counts as having no attachments, so
                // the job still ends with rc_Ok.
                if (rc == ERetcode.rc_UnsupportedFileType)
                    return ERetcode.rc_Ok;
                else if (rc != ERetcode.rc_Ok)
                    return rc;

                // A null or empty entry list also ends with rc_Ok and leaves p_extractedFiles
                // null.
                if (alist.IsNullOrEmpty())
                    return ERetcode.rc_Ok;

                foreach (Archive.Entry atch in alist) {
                    IniFile att_ini = ini.Clone();  // every attachment needs a new CIniFile object, if the action is "Combine" too
                    // Each clone starts from the job ini as Convert and Convert1 left it and only
                    // changes Filepath, so the output format, output folder and other options
                    // carry over to the attachment.
                    att_ini.SetString("Query", "Filepath", atch.path);
                    // Combine mode appends each attachment into the main output. MultipageType
                    // becomes Append, and CombineFile gets only the file name of combineFile,
                    // which Convert passes as the first output of the main conversion.
                    // PrepareIniForConvert then moves the Append setting into
                    // FileReducingSettings, so only the final group combines.
                    if (ta == TreatAttachments.Combine) {
                        att_ini.SetInt("Query", "MultipageType", (int)(EMultipageMode)MultipageType.Append);
                        att_ini.SetString("Query", "CombineFile", LongPath.GetFileName(combineFile));
                        PrepareIniForConvert(att_ini);
                    }
                    // A fresh list per attachment keeps a failed attachment's partial outputs out
                    // of the common list.
                    var att_outFilesList = new List<string>();
                    rc = Convert1(att_ini, atch.path, ref errorDetails, att_outFilesList);
                    if (rc != ERetcode.rc_Ok)
                        return rc;

                    commonOutFilesList.AddRange(att_outFilesList);
                }
                // The entries are handed back only after every attachment has converted.
                p_extractedFiles = alist;
            }
            catch {
            }
            finally {
                // The finally block removes the extraction folder, together with the extracted
                // attachment files, on every exit path, including the early returns above.
                if (!tmpAttFolder.IsNullOrEmpty()) {
                    mw.log.Details("Delete tmp-folder: " + tmpAttFolder + "\n");
                    Func.DeleteFolder(tmpAttFolder);
                }
            }
            return rc;
        }

        /// <summary>
        /// Moves options that must apply only to the final output from Query into a
        /// FileReducingSettings section. That section makes BuildCodecChain append an edit group
        /// for PDF and raster targets. It also makes Fill_FormatSaveSettings give the page range,
        /// multipage mode and output password only to codecs with applyEditOpers; every other codec
        /// gets "all" and Split.
        /// </summary>
        private void PrepareIniForConvert(IniFile ini)
        {
            // The section is rebuilt on each call, so a second call on the same ini, as
            // ConvertAttachments makes in Combine mode, does not keep values from the first call.
            ini.RemoveSection("FileReducingSettings");

            // fix ocr-source-password issue
            var srcPwd = ini.GetString("Query", "DstPwd", "");
            if (!srcPwd.IsNullOrEmpty()) {
                ini.SetString("FileReducingSettings", "DstPwd", srcPwd);
                ini.RemoveEntry("Query", "DstPwd");
                ini.AddStringList("Query", "SrcPwd", new List<string>() { srcPwd });
            }

            // For an output format that cannot hold several pages, PageRange and MultipageType
            // stay in Query, and Fill_FormatSaveSettings reads them there.
            if (!FilesInfo.CanBeMultipage(Func.GetFileType(ini, "Query", "OutFormat", mw.fileInfo)))
                return;

            // Save the PageRange option only for the last conversion
            var pages = ini.GetString("Query", "PageRange", "all");
            // Only a value other than the default is moved. A job with PageRange "1-3" gets the
            // range in FileReducingSettings, while a job with "all" writes nothing there.
            if (pages != "all") {
                ini.SetString("FileReducingSettings", "PageRange", pages);
                ini.RemoveEntry("Query", "PageRange");
            }
            // Save the Multipage type only for the last conversion
            EMultipageMode mptype = (EMultipageMode)ini.GetInt("Query", "MultipageType", (int)EMultipageMode.Split);
            // Split is the default. Any other mode, such as Append, is moved so that only the last
            // group combines pages.
            if (mptype != EMultipageMode.Split) {
                ini.SetInt("FileReducingSettings", "MultipageType", (int)mptype);
                ini.RemoveEntry("Query", "MultipageType");
            }
        }

        /// <summary>
        /// Entry point for one source file. PrepareIniForConvert must run before Convert1, because
        /// BuildCodecChain checks for the FileReducingSettings section it creates. After the main
        /// conversion succeeds, attachments are handled according to the ConvertAttachments value
        /// in Query, which defaults to Separate.
        /// </summary>
        public ERetcode Convert(IniFile ini, string filepath, ref string errorDetails, List<string> commonOutFilesList, out List<Archive.Entry> extractedFiles)
        {
            extractedFiles = null;
            PrepareIniForConvert(ini);
            
            // A failed main conversion returns at once, and the attachments are never touched.
            ERetcode rc = Convert1(ini, filepath, ref errorDetails, commonOutFilesList);
            if (rc != ERetcode.rc_Ok)
                return rc;

            TreatAttachments ta = (TreatAttachments)ini.GetInt("Query", "ConvertAttachments", (int)TreatAttachments.Separate);
            // Ignore skips the attachment step entirely, even for a source that has attachments.
            if (ta == TreatAttachments.Ignore)
                return ERetcode.rc_Ok;

            // Attachments can be combined only into a single multi-page output file
            var outFormat = Func.GetFileType(ini, "Query", "OutFormat", mw.fileInfo);
            // Combine needs a single multi-page target. A PDF output made of one file keeps
            // Combine, while a PDF split into three page files (Count 3) or any PNG output falls
            // back to Separate.
            if (ta == TreatAttachments.Combine && !(commonOutFilesList.Count <= 1 && (outFormat == FileType.Pdf || outFormat == FileType.Tiff)))
                ta = TreatAttachments.Separate;

            FileType srcf;
            // The return code is not checked here. srcf is only used to ask whether this type can
            // carry attachments at all.
            mw.fileInfo.GetFileType(filepath, out srcf, false);
            int attCount = mw.GetAttachmentsCount(filepath, ini);
            // Both checks must pass: the type must be able to hold attachments, and the count must
            // be greater than zero.
            if (FilesInfo.CanHasAttachments(srcf) && attCount > 0) {
                // For Combine, the job's ExistingFileActions is switched to Overwrite before
                // ConvertAttachments clones the ini, so each attachment clone carries Overwrite
                // instead of the job's own choice.
                if (ta == TreatAttachments.Combine)
                    ini.SetInt("Query", "ExistingFileActions", (int)ExistingFileActions.Overwrite);
                // commonOutFilesList[0] is the main output that Convert1 has just added. In
                // Combine mode its file name becomes CombineFile for every attachment.
                rc = ConvertAttachments(ini, filepath, commonOutFilesList[0], srcf, ta, attCount, commonOutFilesList, ref errorDetails, out extractedFiles);
            }
            return rc;
        }

        /// <summary>
        /// Runs one file through the conversion route for OutFormat and, on success, adds the final
        /// output names to commonOutFilesList. It resolves the source and destination types,
        /// optionally loads metadata, builds the chains and tries them one after another. It is
        /// used both for the main file and for each attachment.
        /// </summary>
        public ERetcode Convert1(IniFile ini, string filepath, ref string errorDetails, List<string> commonOutFilesList)
        {
            ERetcode rc;
            FileType srcf;
            // An unrecognised source type returns the detection code unchanged.
            rc = mw.fileInfo.GetFileType(filepath, out srcf, false);
            if (rc != ERetcode.rc_Ok)
                return rc;
            FileType dstf = Func.GetFileType(ini, "Query", "OutFormat", mw.fileInfo);
            // A missing or unknown OutFormat gives rc_InvalidParameter before any helper is
            // called.
            if (dstf == FileType.Unknown)
                return ERetcode.rc_InvalidParameter;

            // Load metadata
            metadataList = null;    // for already loaded metadata
            // Metadata is loaded only when SaveMetadata is set and both types can carry it.
            // Because metadataList is reset first, a previous file's metadata is never reused. A
            // failed or empty load is ignored, but a failure in OnLoadMetadata_Handler stops the
            // conversion.
            if (ini.GetBool("Query", "SaveMetadata", false) && FilesInfo.CanHasMetadata(srcf) && FilesInfo.CanHasMetadata(dstf)) {
                List<FileMetadataBase> loadedMetadata;
                rc = mw.GetFileMetadata(ini, out loadedMetadata, ref errorDetails);
                if (rc == ERetcode.rc_Ok && !loadedMetadata.IsNullOrEmpty()) {
                    metadataList = loadedMetadata;
                    rc = mw.OnLoadMetadata_Handler(metadataList, ref errorDetails);
                    if (rc != ERetcode.rc_Ok)
                        return rc;
                }
            }

            // Build codec chains
            List<List<List<Codec>>> chainList = new List<List<List<Codec>>>();
            // A pair with no route stops here with the code from BuildCodecChain, for example
            // rc_InvalidConversion or rc_FileFormatNotSupported.
            rc = BuildCodecChain(ini, chainList, srcf, dstf);
            if (rc != ERetcode.rc_Ok)
                return rc;


            // Every codec that ran is remembered so that its temp folder can be removed in the
            // finally block, whether or not its chain succeeded.
            List<Codec> used_codecs = new List<Codec>();
            
            // the var "outFilesList" is required by the first codecs (as first input) and 
            // subsequently by the last codecs (as resulting output) of each codec chain:
            List<CFileData> outFilesList = null;   // outFilesList[i] = ouput of codecs in group i from the previous grup i-1


            // The start value is a failure. If no codec runs at all, the result is then
            // rc_FileConvertingFailed and not OK.
            rc = ERetcode.rc_FileConvertingFailed;
            try {
                // mw1 gives intermediate outputs a fixed name pattern inside temp folders. mw2
                // carries the job's OutFileNameTemplate and is used only for the last group, so
                // only the final files get names from the job.
                MacrosWrapper mw1 = new MacrosWrapper() {
                    srcFilepath = filepath,
                    outFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}"
                };
                MacrosWrapper mw2 = new MacrosWrapper() {
                    srcFilepath = filepath,
                    outFileNameTemplate = ini.GetString("Query", "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}")
                };
                // mw_ExtraInfo keeps, for each output file, the macro wrapper returned by the step
                // that split the source into pages. This lets the page number and page count reach
                // the final names even after later steps.
                var mw_ExtraInfo = new List<MacrosWrapper>();

                // Each "chain" transforms the source file into the destination file.
                bool failed = false;
                // Each chain is a list of groups run in order, and each group holds alternative
                // codecs for one step. The first codec in a group that succeeds ends that group.
                // If every codec in a group fails, the whole chain is marked failed. The outer
                // loop stops after the first chain that completes; a failed one leaves it to the
                // next.
                foreach (var chain in chainList) {
                    foreach (var group in chain) {  // processing of original src-file is completed in the last group.
                        // In a chain with a single group, that group is both first and last, so it
                        // reads the source file and writes straight to OutFolder.
                        bool lastGroup = (group == chain.Last());
                        // The first group reads the source file itself. Each later group reads the
                        // complete output list of the group before it.
                        var inFilesList = (group != chain.First()) ? outFilesList : new List<CFileData> { new CFileData(filepath, 0, default(DateTime), null) };

                        outFilesList = new List<CFileData>();
                        int idx = -1;
                        // Each input is run through the group's codecs on its own, and the outputs
                        // of all inputs in the group collect in one outFilesList.
                        foreach (CFileData inf in inFilesList) {
                            idx++;
                            if (lastGroup) {
                                inf.m_MacrosWrapper = mw2.Clone();      // set real macros values for last group
                                // Page info is copied only when the input count matches the stored
                                // wrappers. For example, if a 3-page PDF was split into 3 files
                                // earlier and converted one to one since, the third input takes
                                // srcFilePage and srcFilePages from mw_ExtraInfo[2].
                                if (inFilesList.Count == mw_ExtraInfo.Count) {  // Set the real values for SrcFilePage and SrcFilePages for last group
                                    inf.m_MacrosWrapper.srcFilePage = mw_ExtraInfo[idx].srcFilePage;
                                    inf.m_MacrosWrapper.srcFilePages = mw_ExtraInfo[idx].srcFilePages;
                                }
                            }
                            else
                                inf.m_MacrosWrapper = mw1.Clone();      // set common placeholders for intermediate groups
                            // The codecs in a group are alternatives, in their listed or
                            // user-preferred order. The loop ends at the first codec that succeeds
                            // for this input.
                            for (int i = 0; i < group.Count; ++i) {
                                var codec = group[i];
                                rc = codec.Fill_DE(inf, ini, lastGroup);
                                // A failure in Fill_DE or SetOutput moves on to the next
                                // alternative without running the helper, and that codec is not
                                // added to used_codecs.
                                if (rc != ERetcode.rc_Ok) {
                                    con.Error("FillDE error: " + Func.GetErrorCodeString(rc) + "\n");
                                    continue;
                                }
                                // On the last step the codec writes to OutFolder. On any other
                                // step, SetOutput creates a private temp folder for it.
                                rc = codec.SetOutput(mw.tempFolderPath, ini.GetString("Query", "OutFolder", ""), lastGroup);
                                if (rc != ERetcode.rc_Ok) {
                                    con.Error("SetOutput error: " + Func.GetErrorCodeString(rc));
                                    continue;
                                }

                                // Call helpers first => last
                                int nPos = con.GetConsolePos();
                                con.Print(string.Format("Start {0}: Helper={1} ...\n", codec.procId, codec.helperId));
                                // The helper log is cleared before each attempt, so what is
                                // appended afterwards belongs to this codec alone.
                                log.ClearTPLog();
                                rc = codec.ProcessFile(outFilesList);
                                used_codecs.Add(codec);
                                con.ClearTextFromPos(nPos - 1);     // remove current working status text
                                if (rc == ERetcode.rc_Ok) {
                                    log.AppendTPLog_IfVerbose(rc);
                                    log.Log(string.Format("{0}: Helper={1} Ok\n", codec.procId, codec.helperId));
                                    // When the group so far has produced more files than it
                                    // received, for example one PDF in and 3 page files out, the
                                    // stored wrappers are replaced by those of the new files. With
                                    // exactly one output, a single entry is kept, and a page count
                                    // above 1 is carried into it.
                                    if (outFilesList.Count > inFilesList.Count) {
                                        mw_ExtraInfo.Clear();
                                        outFilesList.ForEach((x) => { mw_ExtraInfo.Add(x.m_MacrosWrapper); });
                                    }
                                    else if (outFilesList.Count == 1) {
                                        if (mw_ExtraInfo.IsEmpty())
                                            mw_ExtraInfo.Add(outFilesList[0].m_MacrosWrapper);
                                        if (outFilesList[0].m_MacrosWrapper.srcFilePages > 1)
                                            mw_ExtraInfo[0].srcFilePages = outFilesList[0].m_MacrosWrapper.srcFilePages;
                                    }
                                    // Success skips the remaining alternatives for this input.
                                    break;
                                }
                                else {
                                    log.AppendTPLog(rc);
                                    string msg = string.Format("{0}: Codec {1} of {2}, Helper=\"{3}\" rc={4}\n", 
                                        codec.procId, i + 1, group.Count, codec.helperId, Func.GetErrorCodeString(rc));
                                    // Failures of earlier alternatives are logged only as
                                    // warnings. The failure of the last alternative is logged as
                                    // an error, since no codec is left for this input.
                                    if (codec == group.Last())
                                        log.Error(msg);
                                    else
                                        log.Warning(msg);
                                }
                            } // codec list

                            // An input that no codec could handle fails the whole chain, and the
                            // remaining inputs and groups of that chain are skipped.
                            if (rc != ERetcode.rc_Ok) {
                                failed = true;
                                break;
                            }
                        } // inFilesList
                        if (failed)
                            break;
                    }
                    // rc is OK here only when every group of the chain succeeded. A failed chain
                    // hands on to the next one, the fallback route.
                    if (rc == ERetcode.rc_Ok)
                        break;
                    // The flag is reset before the next chain. If every chain fails, rc keeps the
                    // failure code of the last attempt.
                    failed = false;
                }
            }
            catch (Exception ex) {
                // Any exception ends all chains and is reported as rc_InternalError, with its
                // message appended to errorDetails.
                errorDetails += "\n" + ex.Message;
                rc = ERetcode.rc_InternalError;
            }
            finally {
                // FreeResources deletes the temp folders of intermediate steps. A codec listed
                // twice does no harm, because the folder name is cleared after the first deletion.
                used_codecs.ForEach(codec => codec.FreeResources());
            }

            // Only the last group's outputs are reported. The intermediate files were in the temp
            // folders removed above.
            if(rc == ERetcode.rc_Ok)
                outFilesList.ForEach(x => { commonOutFilesList.Add(x.m_sFileName); });

            return rc;
        }


        /// <summary>
        /// Save settings type used only by the copy step, which reads the output folder and the
        /// overwrite action from it.
        /// </summary>
        private class CCopySettings : CSaveSettings { }

        /// <summary>Single codec class</summary>
        public partial class Codec
        {
            /// <summary>
            /// One Codec is one helper that can run one step. The instances in codecs hold the
            /// helper's full format lists, while chains hold copies made by AddCodec with a single
            /// srcf/dstf pair. For each input, Fill_DE, SetOutput and ProcessFile are called in
            /// that order, and FreeResources is called after the run. This constructor casts the
            /// reported formats to FileType and keeps the default procId ConvertFile.
            /// </summary>
            public Codec(List<EFileType> src, List<EFileType> dst, EHelperID helperId) : base()
            {
                this.src = src.Cast<FileType>().ToList();
                this.dst = dst.Cast<FileType>().ToList();
                this.helperId = helperId;

                mw = Application.Current.MainWindow as MainWindow;
            }

            /// <summary>
            /// This constructor is mainly for the OCR helper, but can be used for other processing service too
            /// </summary>
            /// <param name="procId">processing service; eProcID_Convert or eProcID_Copy</param>
            public Codec(EProcID procId)
            {
                // Used for the copy step. No helper is attached, and src and dst stay null.
                this.procId = procId;
                this.helperId = (EHelperID)HelperId.Unknown;
                mw = Application.Current.MainWindow as MainWindow;
            }

            public Codec(Codec rhs)
            {
                // The copy shares the format lists with the registered codec and leaves procId at
                // ConvertFile. AddCodec sets srcf and dstf afterwards, and AddOCRStep changes
                // procId where needed.
                src = rhs.src;
                dst = rhs.dst;
                helperId = rhs.helperId;
                mw = Application.Current.MainWindow as MainWindow;
            }

            /// <summary>
            /// Deletes the temp folder that SetOutput created for an intermediate step and clears
            /// the name, so repeated calls do nothing.
            /// </summary>
            public void FreeResources()
            {
                if(!_tempFolder.IsNullOrEmpty()) {
                    mw.log.Details("Delete tmp-folder: " + _tempFolder + "\n");
                    Func.DeleteFolder(_tempFolder);
                    _tempFolder = "";
                }
            }

            /// <summary>Fill a codec data exchange pack based on current procId</summary>
            /// <param name="fd">current source file for processing</param>
            /// <param name="lastStepInChain">whether the current convert-step is final (in the chain of helpers)</param>
            /// <returns>retcode</returns>
            public ERetcode Fill_DE(CFileData fd, IniFile ini, bool lastStepInChain)
            {
                // cini is stored here, so Fill_DE must run before any Fill_ method or SetOutput.
                // An unknown procId leaves rc_UnsupportedFeature.
                cini = ini;
                ERetcode rc = ERetcode.rc_UnsupportedFeature;
                switch (procId) {
                    case EProcID.ConvertFile:
                        rc = Fill_Convert(fd, lastStepInChain);
                        break;
                    case (EProcID)ProcId.CopyFile:
                        rc = Fill_Copy(fd);
                        break;
                    case (EProcID)ProcId.OCR:
                        rc = Fill_OCR(fd);
                        break;
                }
                return rc;
            }

            private ERetcode Fill_Convert(CFileData fd, bool lastStepInChain)
            {
                cde = null;
                ERetcode rc;
                FileType filetype;
                // The input type is checked first, so an unrecognised intermediate file fails this
                // alternative before any helper call.
                rc = mw.fileInfo.GetFileType(fd.m_sFileName, out filetype, false);
                if (rc != ERetcode.rc_Ok)
                    return rc;
                cde = new Convert_DataExchange() {
                    sFile = fd.m_sFileName,
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper
                };
                // The job's source passwords are merged into the exchange, including an output
                // password that PrepareIniForConvert moved there.
                cde.saPassword.UnionWithCheckNull(cini.GetStringList("Query", "SrcPwd"));
                // The save settings depend on dstf. A destination outside the supported list
                // returns rc_FileFormatNotSupported here.
                rc = Fill_FormatSaveSettings(cde, lastStepInChain);
                if (rc != ERetcode.rc_Ok)
                    return rc;
                (cde.SaveSettings as CSaveSettings).nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);

                // Only codecs of the edit group, marked by BuildCodecChain, get the edit
                // operations added.
                if (applyEditOpers)
                    AddEditOpers();

                return ERetcode.rc_Ok;
            }

            private ERetcode Fill_Copy(CFileData fd)
            {
                // The copy step needs no format settings. It takes the input path, the output
                // folder from Query and the overwrite action, and SetOutput later replaces the
                // folder on intermediate steps.
                cde = new Convert_DataExchange() {
                    sFile = fd.m_sFileName,
                    SaveSettings = new CCopySettings() { sOutFolder = cini.GetString("Query", "OutFolder") },
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper
                };
                (cde.SaveSettings as CCopySettings).nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);
                return ERetcode.rc_Ok;
            }

            private ERetcode Fill_OCR(CFileData fd)
            {
                ocr = null;
                ERetcode rc;
                FileType filetype;
                rc = mw.fileInfo.GetFileType(fd.m_sFileName, out filetype, false);
                if (rc != ERetcode.rc_Ok)
                    return rc;
                // The rasterization resolution defaults to 300, and the result is written as PDF
                // with all pages. OCRLanguages is read as a list of integers cast to OCRLanguage,
                // and a missing list leaves the set empty.
                ocr = new OCR_DataExchange(null) {
                    sFile = fd.m_sFileName,
                    nOCRResolution = cini.GetInt("Query", "RasterizationResolution", 300),
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper
                };
                ocr.saPassword.UnionWithCheckNull(cini.GetStringList("Query", "SrcPwd"));

                ocr.OCRLanguages = new HashSet<OCRLanguage>();

                var langs = cini.GetIntList("Query", "OCRLanguages");
                if (langs != null)
                    langs.ForEach((lang) => { ocr.OCRLanguages.Add((OCRLanguage)lang); });

                ocr.SaveSettings = new CPDFSaveSettings() {
                    sPageRange = "all",
                    sOutFolder = cini.GetString("Query", "OutFolder")
                };
                (ocr.SaveSettings as CSaveSettings).nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);
                return ERetcode.rc_Ok;
            }

            /// <summary>
            /// Builds the save settings for this codec's destination type. A destination not listed
            /// here returns rc_FileFormatNotSupported, which ends this alternative.
            /// </summary>
            private ERetcode Fill_FormatSaveSettings(Convert_DataExchange cde, bool lastStepInChain)
            {
                CSaveSettings ss = null;
                switch (dstf) {
                    case FileType.DocX:
                        ss = new CDOCXSaveSettings();
                        break;
                    case FileType.Gif:
                        // GIF defaults: 256 colours and a global palette, with interlace and frame
                        // interpolation off.
                        ss = new CGIFSaveSettings() {
                            nColors = cini.GetInt("Query", "Gif.Colors", 256),
                            bInterlace = cini.GetBool("Query", "Gif.Interlace", false),
                            bCreateGlobalPalette = cini.GetBool("Query", "Gif.CreateGlobalPalette", true),
                            bNearbyFramesInterpolation = cini.GetBool("Query", "Gif.NearbyFramesInterpolation", false)
                        };
                        break;
                    case FileType.Jpeg:
                        // JPEG defaults: resolution 300, quality 85 and RGB 24-bit, with the
                        // horizontal and vertical resolution left at -1 unless the job sets them.
                        ss = new CJPEGSaveSettings() {
                            nResolution = cini.GetInt("Query", "RasterizationResolution", 300),
                            nPixelType = (EPixelType)cini.GetInt("Query", "Jpeg.PixelType", (int)EPixelType.PT_RGB_24),
                            nJPGQuality = cini.GetInt("Query", "Jpeg.Quality", 85),
                            nHorResolution = cini.GetInt("Query", "Jpeg.HorResolution", -1),
                            nVerResolution = cini.GetInt("Query", "Jpeg.VerResolution", -1),
                        };
                        break;
                    case FileType.Pdf:
                        ss = new CPDFSaveSettings() {
                            bGrayScale = cini.GetBool("Query", "Grayscale", false),
                            nPDFType = cini.GetBool("Query", "Pdf.PdfA", false) ? PDFType.pdfa : PDFType.regular,
                            bMinSize = cini.GetBool("Query", "MinSize", false),
                            bText2Curves = cini.GetBool("Query", "Pdf.Text2Curves", false),
                            pageCreationWidth = cini.GetFloat("Query", "Pdf.PageCreationWidth", -1),
                            pageCreationHeight = cini.GetFloat("Query", "Pdf.PageCreationHeight", -1)
                        };
                        break;
                    case FileType.Png:
                        ss = new CPNGSaveSettings() {
                            nPixelType = (EPixelType)cini.GetInt("Query", "PixelType", (int)EPixelType.PT_RGB_24),
                            nResolution = cini.GetInt("Query", "RasterizationResolution", 300)
                        };
                        break;
                    case FileType.Rtf:
                        ss = new CRTFSaveSettings();
                        break;
                    case FileType.Text:
                        ss = new CTEXTSaveSettings();
                        break;
                    case FileType.Tiff:
                        ss = new CTIFFSaveSettings() {
                            nPixelType = (EPixelType)cini.GetInt("Query", "PixelType", (int)EPixelType.PT_RGB_24),
                            nTIFFCompression = (TiffCompression)cini.GetInt("Query", "Compression", (int)TiffCompression.cmprsPackbits),
                            nResolution = cini.GetInt("Query", "RasterizationResolution", 300),
                            bDithering = cini.GetBool("Query", "Dithering", true)
                        };
                        break;
                    case FileType.Xps:
                        ss = new CXPSSaveSettings() {
                            bMinSize = cini.GetBool("Query", "MinSize", false)
                        };
                        break;
                    default:
                        return ERetcode.rc_FileFormatNotSupported;
                }
                ss.metadataList = mw.Cfw.metadataList;

                EMultipageMode mptype;
                // When PrepareIniForConvert has moved the final-only options into
                // FileReducingSettings, only the edit codec applies them, plus the output password
                // for PDF. Every other step converts all pages in Split mode.
                if (cini.SectionExists("FileReducingSettings")) {
                    if (applyEditOpers) {
                        ss.sPageRange = cini.GetString("FileReducingSettings", "PageRange", "all");
                        mptype = (EMultipageMode)cini.GetInt("FileReducingSettings", "MultipageType", (int)EMultipageMode.Split);
                        if (ss is CPDFSaveSettings)
                            (ss as CPDFSaveSettings).sDstPassword = cini.GetString("FileReducingSettings", "DstPwd", "");
                    }
                    else {
                        ss.sPageRange = "all";
                        mptype = (EMultipageMode)EMultipageMode.Split;
                    }
                }
                else {
                    // Without that section, the page range and mode are read from Query and then
                    // removed. They therefore reach only the first codec filled from this ini
                    // object, and later fills get "all" and Split.
                    ss.sPageRange = cini.GetString("Query", "PageRange", "all");
                    cini.RemoveEntry("Query", "PageRange");
                    mptype = (EMultipageMode)cini.GetInt("Query", "MultipageType", (int)EMultipageMode.Split);
                    cini.RemoveEntry("Query", "MultipageType");
                }
                ss.sOutFolder = cini.GetString("Query", "OutFolder", "");
                // Multi-page settings: an Append request on a step that is not the last is turned
                // into Split, so pages are combined only by the final group.
                if (ss is CMultipageSaveSettings) {
                    if (!lastStepInChain && mptype == (EMultipageMode)MultipageType.Append)
                        mptype = EMultipageMode.Split;  // NOTE: assume FCH don't support sequental combining yet
                    (ss as CMultipageSaveSettings).nMultipageMode = mptype;
                    // In Append mode the output name becomes CombineFile, or "Combine." plus the
                    // destination extension, for example Combine.pdf. insertTo defaults to -1.
                    if(mptype == (EMultipageMode)MultipageType.Append) {
                        cde.mw.outFileNameTemplate = cini.GetString("Query", "CombineFile", "Combine." + mw.fileInfo.GetFileExtensionByType(dstf));
                        (ss as CMultipageSaveSettings).insertTo = cini.GetInt("Query", "InsertTo", -1);
                    }
                }
                cde.SaveSettings = ss;
                return ERetcode.rc_Ok;
            }

            /// <summary>
            /// Runs the helper call prepared by Fill_DE and SetOutput, and appends its outputs to
            /// the group's list only on success. An unknown procId returns rc_UnsupportedFeature
            /// and adds nothing.
            /// </summary>
            public ERetcode ProcessFile(List<CFileData> outFilesList)
            {
                ERetcode rc = ERetcode.rc_UnsupportedFeature;
                switch (procId) {
                    case EProcID.ConvertFile:
                        rc = Convert();
                        if (rc == ERetcode.rc_Ok)
                            outFilesList.AddRange(cde.saOutFilesList);
                        break;
                    case (EProcID)ProcId.CopyFile:
                        rc = Copy();
                        if (rc == ERetcode.rc_Ok)
                            outFilesList.AddRange(cde.saOutFilesList);
                        break;
                    case (EProcID)ProcId.OCR:
                        rc = OCR();
                        if (rc == ERetcode.rc_Ok)
                            outFilesList.AddRange(ocr.saOutFilesList);
                        break;
                }
                return rc;
            }

            public ERetcode Convert()
            {
                cde.helperID = helperId;
                // The exchange object is passed by ref, and the helper fills saOutFilesList on it.
                // rc_Ok with no output files becomes rc_CantCreateFile, so the group tries the
                // next alternative.
                ERetcode rc = (ERetcode)mw.tpImpl.ConvertFile(ref cde);
                if (rc == ERetcode.rc_Ok && cde.saOutFilesList.IsEmpty())
                    rc = ERetcode.rc_CantCreateFile;
                return rc;
            }

            public ERetcode Copy()
            {
                // rc starts as rc_FileIOError and becomes rc_Ok only after both the copy and the
                // output entry have succeeded. An exception keeps the error.
                ERetcode rc = ERetcode.rc_FileIOError;
                try {
                    // The target is the output folder plus the input's file name, so the copy
                    // keeps its name.
                    string outFilepath = LongPath.Combine(LongPath.GetFullPath((cde.SaveSettings as CCopySettings).sOutFolder), LongPath.GetFileName(cde.sFile));
                    Func.CopyFileMode mode = Func.CopyFileMode.Overwrite;
                    // The overwrite action maps to a copy mode: Overwrite to Overwrite,
                    // CreateNewFile to Existing and Skip to FileSizeCheck. Any other value keeps
                    // Overwrite.
                    switch((cde.SaveSettings as CCopySettings).nOverwriteExistingFile) {
                        case ExistingFileActions.Overwrite:
                            mode = Func.CopyFileMode.Overwrite;
                            break;
                        case ExistingFileActions.CreateNewFile:
                            mode = Func.CopyFileMode.Existing;
                            break;
                        case ExistingFileActions.Skip:
                            mode = Func.CopyFileMode.FileSizeCheck;
                            break;
                    }
                    Func.CopyFile(cde.sFile, outFilepath, mode);
                    cde.saOutFilesList.Add(new CFileData(outFilepath, 0, default(DateTime), cde.mw));
                    rc = ERetcode.rc_Ok;
                }
                catch { }
                return rc;
            }

            public ERetcode OCR()
            {
                ocr.helperID = helperId;
                // Same rule as Convert: success without any output files counts as
                // rc_CantCreateFile.
                ERetcode rc = (ERetcode)mw.tpImpl.OCRFile(ref ocr);
                if (rc == ERetcode.rc_Ok && ocr.saOutFilesList.IsEmpty())
                    rc = ERetcode.rc_CantCreateFile;
                return rc;
            }

            public ERetcode SetOutput(string tempFolder, string outFolder, bool lastStep)
            {
                // SetOutput needs the save settings that Fill_DE created. Without them, for
                // example after an unknown procId or a failed fill, it returns
                // rc_InvalidParameter.
                CSaveSettings ss = null;
                switch (procId) {
                    case EProcID.ConvertFile:
                    case (EProcID)ProcId.CopyFile:
                        ss = cde.SaveSettings as CSaveSettings;
                        break;
                    case (EProcID)ProcId.OCR:
                        ss = ocr.SaveSettings as CSaveSettings;
                        break;
                }
                if (ss == null)
                    return ERetcode.rc_InvalidParameter;
                if (lastStep)
                    ss.sOutFolder = outFolder;
                else {
                    // Each intermediate step gets a unique folder under tempFolder, and the name
                    // is remembered for FreeResources.
                    _tempFolder = Func.GetUniqueFolder(tempFolder, "cvc", true);
                    ss.sOutFolder = _tempFolder;
                }
                return ERetcode.rc_Ok;
            }

            public bool HasConversion(FileType srcFileType, FileType dstFileType)
            {
                // Source and destination are checked independently. A codec listing sources Doc
                // and Rtf and destinations Pdf and Xps reports true for Rtf to Xps.
                return src.Any(x => x == srcFileType) && dst.Any(x => x == dstFileType);
            }

            private MainWindow mw;
            /// <summary>
            /// The full format lists reported by the helper, shared by reference with every copy
            /// made from this codec.
            /// </summary>
            private List<FileType> src, dst;    // can be cast to List<EFileType>
            /// <summary>
            /// The single step this copy was chosen for, set by AddCodec. BuildCodecChain1 looks up
            /// user preferences by this pair.
            /// </summary>
            public FileType srcf, dstf;         // single pair (src-dst): srcf => dstf
            public EHelperID helperId;
            /// <summary>
            /// Selects which Fill_ branch and which ProcessFile branch run.
            /// </summary>
            public EProcID procId = EProcID.ConvertFile;
            /// <summary>
            /// Set only on codecs of the edit group added by BuildCodecChain. It makes the codec
            /// apply the final-only options and the edit operations.
            /// </summary>
            public bool applyEditOpers = false;
            private string _tempFolder = "";
            /// <summary>
            /// The job ini, set by Fill_DE and read by the Fill_ methods.
            /// </summary>
            private IniFile cini;
            /// <summary>
            /// Exchange object for the ConvertFile and CopyFile steps; ocr below is used for the
            /// OCR step.
            /// </summary>
            public Convert_DataExchange cde;
            public OCR_DataExchange ocr;
        }


        /// <summary>
        /// Appends an OCR group of PDF to PDF to the chain. It returns rc_Error when the OCR helper
        /// is not registered, and in that case the chain is left unchanged.
        /// </summary>
        private ERetcode AddOCRStep(List<List<Codec>> chain)
        {
            // The added codecs are copies, so switching their procId to OCR leaves the registered
            // codec unchanged.
            var list = new List<Codec>();
            if (AddCodec(list, EHelperID.PatagamesOCR, FileType.Pdf, FileType.Pdf)) {
                list.ForEach((x) => { x.procId = (EProcID)ProcId.OCR; });
                chain.Add(list);
            }
            return list.Count > 0 ? ERetcode.rc_Ok : ERetcode.rc_Error;
        }

        /// <summary>
        /// Adds steps common to every chain after BuildCodecChain1 has found the routes, in this
        /// order: OCR for PDF output, then an edit group, then an append group. Each step is
        /// appended to every chain, so all alternatives end with the same steps.
        /// </summary>
        private ERetcode BuildCodecChain(IniFile ini, List<List<List<Codec>>> chainList, FileType src, FileType dst)
        {
            ERetcode rc = BuildCodecChain1(ini, chainList, src, dst);
            if (rc != ERetcode.rc_Ok)
                return rc;

            if (dst == FileType.Pdf && ini.GetBool("Query", "Ocr", false)) {
                // AddOCRStep's result is ignored here. Without a registered OCR helper, the chains
                // stay as they were.
                chainList.ForEach((lst) => { AddOCRStep(lst); });
            }

            // Edit operations, or final-only options moved by PrepareIniForConvert, add a final
            // edit group for PDF and raster targets. XPS, DocX, Text and Rtf targets get no such
            // group. The same list object is appended to every chain.
            if(ini.EnumSections("EditOper_") != null || ini.SectionExists("FileReducingSettings")) {
                var clist = new List<Codec>();
                switch (dst) {
                    case FileType.Xps:
                    case FileType.DocX:
                    case FileType.Text:
                    case FileType.Rtf:
                        break;
                    case FileType.Pdf:
                    case FileType.Jpeg:
                    case FileType.Png:
                    case FileType.Tiff:
                        AddCodec(clist, EHelperID.ABCPDF, dst, dst);
                        break;
                }
                if (!clist.IsNullOrEmpty()) {
                    clist.ForEach((x) => { x.applyEditOpers = true; });
                    chainList.ForEach((lst) => { lst.Add(clist); });
                }
            }
            
            // An Append request adds one more group for PDF and TIFF that combines the pages. When
            // PrepareIniForConvert has moved the mode into FileReducingSettings, Query no longer
            // holds it and this group is not added.
            if (ini.GetInt("Query", "MultipageType", (int)EMultipageMode.Split) == (int)(EMultipageMode)MultipageType.Append) {
                if (dst == FileType.Pdf || dst == FileType.Tiff) {
                    var clist = new List<Codec>();
                    AddCodec(clist, EHelperID.ABCPDF, dst, dst);
                    if(!clist.IsNullOrEmpty())
                        chainList.ForEach((lst) => { lst.Add(clist); });
                }
            }

            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Finds the helpers for src to dst. When no helper converts directly, it first builds a
        /// chain to an intermediate format by recursion, then appends the remaining step to the
        /// last chain. A direct chain is added to chainList here only when clist is non-empty.
        /// Otherwise rc keeps the last result, rc_InvalidConversion by default.
        /// </summary>
        private ERetcode BuildCodecChain1(IniFile ini, List<List<List<Codec>>> chainList, FileType src, FileType dst)
        {
            // lst becomes the chain for a direct conversion. clist collects the alternatives for
            // that one step through the local AddHelper and CopyHelper.
            var lst = new List<List<Codec>>();
            List<Codec> clist = new List<Codec>();  // Current set of codecs
            // rc stays rc_InvalidConversion when the destination is handled but no branch matches
            // the source, or when none of the listed helpers is registered for the pair.
            ERetcode rc = ERetcode.rc_InvalidConversion;

            switch (dst) {
                case FileType.DocX:
                    switch (src) {
                        case FileType.Msg:
                            // Two-step route: the recursive call adds a chain ending at the
                            // intermediate format, Rtf here, and AddCodec1 then appends the final
                            // step to that last chain. clist stays empty, so the method returns
                            // the recursion's rc.
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Rtf);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.Word, FileType.Rtf, dst),
                            });
                            break;
                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Html:
                        case FileType.Xml:
                        case FileType.Mht:
                        case FileType.Wpd:
                            // A helper is added only if it is registered and reports this pair.
                            // The order of the AddHelper calls is the default order of the
                            // alternatives.
                            AddHelper(EHelperID.Word, src, dst);
                            break;
                        case FileType.Pdf:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddHelper(EHelperID.ABCImageHelper, src, dst);
                            break;
                        case FileType.Rtf:
                        case FileType.Text:
                            AddHelper(EHelperID.Word, src, dst);
                            AddHelper(EHelperID.ABCImageHelper, src, dst);
                            break;
                        case FileType.Mpp:
                            AddHelper(EHelperID.Project, src, dst);
                            break;
                    }
                    break;
                case FileType.Rtf:
                    if (src == FileType.Msg)
                        AddHelper(EHelperID.Outlook, src, dst);
                    break;
                case FileType.Pdf:
                    switch (src) {
                        case FileType.Ps:
                            AddHelper(EHelperID.GhostScript, src, dst);
                            break;
                        case FileType.Dwg:
                            AddHelper(EHelperID.CCadLibHelper, src, dst);
                            break;
                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Rtf:
                        case FileType.Wpd:
                            AddHelper(EHelperID.Word, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Text:
                            AddHelper(EHelperID.Word, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.TEXT, src, dst);
                            break;
                        case FileType.Csv:
                            AddHelper(EHelperID.Excel, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Xls:
                        case FileType.XlsX:
                        case FileType.Ods:
                            AddHelper(EHelperID.Excel, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Ppt:
                        case FileType.PptX:
                            AddHelper(EHelperID.PowerPoint, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Pdf:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.PatagamesPdfium, src, dst);
                            AddHelper(EHelperID.ABCImageHelper, src, dst);
                            break;
                        case FileType.Cdr:
                            AddHelper(EHelperID.CorelDraw, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.PatagamesPdfium, src, dst);
                            AddHelper(EHelperID.ABCImageHelper, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            break;
                        case FileType.Eml:
                            AddHelper(EHelperID.Rebex, src, dst);
                            AddHelper(EHelperID.Outlook, src, dst);
                            break;
                        case FileType.Html:
                            AddHelper(EHelperID.ChromeHelper, src, dst);
                            AddHelper(EHelperID.EOPdf, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.Word, src, dst);
                            break;
                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Xps:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.XPSHelper, src, dst);
                            break;
                        case FileType.J2k:
                            // J2k gets two chains. AddCodec2 first adds a separate one-step chain,
                            // which is tried before the two-step route through Tiff built below.
                            AddCodec2(new EHelperID[] { EHelperID.ABCPDF }, src, dst);
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Tiff, dst),
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.ABCImageHelper, FileType.Tiff, dst),
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.OpenOffice, FileType.Tiff, dst)
                            });
                            break;
                        case FileType.Mpp:
                            AddHelper(EHelperID.Project, src, dst);
                            break;
                        case FileType.Mht:
                            AddHelper(EHelperID.Word, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Svg:
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            AddHelper(EHelperID.GhostScript, src, dst);
                            break;
                        case FileType.Wmf:
                            AddCodec2(new EHelperID[] { EHelperID.OpenOffice }, src, dst);
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Tiff, dst)
                            });
                            break;
                        case FileType.Pcx:
                        case FileType.Tga:
                        case FileType.WebP:
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Tiff, dst)
                            });
                            break;
                        case FileType.Msg:
                            AddHelper(EHelperID.Outlook, src, dst);
                            break;
                        case FileType.Vsd:
                        case FileType.VsdX:
                            AddHelper(EHelperID.Visio, src, dst);
                            break;
                        case FileType.Psd:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.PatagamesPdfium, src, dst);
                            AddHelper(EHelperID.OpenOffice, src, dst);
                            break;
                        case FileType.Xml:
                            AddHelper(EHelperID.Word, src, dst);
                            break;
                        case FileType.Dxf:
                            AddHelper(EHelperID.CCadLibHelper, src, dst);
                            break;
                    }
                    break;
                case FileType.Text:
                    // Text from a raster source, or from any source when Ocr is set, goes to PDF
                    // first, then through the OCR step, then to text. ini is null when called from
                    // CanConvert, and the ?. then leaves only the raster test.
                    if (ini?.GetBool("Query", "Ocr", false) == true || FilesInfo.IsRaster(src)) {
                        rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                        if (rc != ERetcode.rc_Ok)
                            return rc;
                        // rc_Error from AddOCRStep, which means no OCR helper is registered, makes
                        // the whole Text route fail.
                        rc = AddOCRStep(chainList.Last());
                        if (rc != ERetcode.rc_Ok)
                            return rc;
                        AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                            new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                        });
                    }
                    else {
                        switch (src) {
                            case FileType.Doc:
                            case FileType.DocX:
                            case FileType.Odt:
                            case FileType.Rtf:
                            case FileType.Wpd:
                                AddHelper(EHelperID.Word, src, dst);
                                AddHelper(EHelperID.OpenOffice, src, dst);
                                AddHelper(EHelperID.ABCPDF, src, dst);
                                break;
                            case FileType.Pdf:
                                AddHelper(EHelperID.ABCPDF, src, dst);
                                AddHelper(EHelperID.PatagamesPdfium, src, dst);
                                break;
                            case FileType.Xml:
                                AddHelper(EHelperID.XML, src, dst);
                                AddHelper(EHelperID.Word, src, dst);
                                break;
                            case FileType.Xps:
                                AddCodec2(new EHelperID[] { EHelperID.ABCPDF }, src, dst);
                                rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                                if (rc != ERetcode.rc_Ok)
                                    return rc;
                                AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                    new Tuple<EHelperID, FileType, FileType>(EHelperID.ABCPDF, FileType.Pdf, dst),
                                    new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                                });
                                break;
                            case FileType.Msg:
                                AddHelper(EHelperID.Outlook, src, dst);
                                break;
                            case FileType.Html:
                            case FileType.Mht:
                                AddHelper(EHelperID.Word, src, dst);
                                AddHelper(EHelperID.ABCPDF, src, dst);
                                break;
                            case FileType.Text:
                                // Text to Text and Xps to Xps are plain copies. The copy codec is
                                // added without looking up any helper.
                                CopyHelper();
                                break;
                            case FileType.Xls:
                            case FileType.Ppt:
                            case FileType.Mpp:
                            case FileType.XlsX:
                            case FileType.PptX:
                            case FileType.Ods:
                            case FileType.Odp:
                            case FileType.Odg:
                            case FileType.Odf:
                            case FileType.Eml:
                            case FileType.Svg:
                            case FileType.Cdr:
                                // These sources reach Text through a PDF made by their own route,
                                // followed by one of two PDF-to-text helpers.
                                rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                                if (rc != ERetcode.rc_Ok)
                                    return rc;
                                AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                    new Tuple<EHelperID, FileType, FileType>(EHelperID.ABCPDF, FileType.Pdf, dst),
                                    new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                                });
                                break;
                        }
                    }
                    break;
                case FileType.Xps:
                    switch (src) {
                        case FileType.Psd:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Xml:
                            AddHelper(EHelperID.Word, src, dst);
                            break;
                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Html:
                        case FileType.Mht:
                        case FileType.Rtf:
                        case FileType.Wpd:
                        case FileType.Text:
                            AddHelper(EHelperID.Word, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Xls:
                        case FileType.XlsX:
                        case FileType.Ods:
                        case FileType.Csv:
                            AddHelper(EHelperID.Excel, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Ppt:
                        case FileType.PptX:
                            AddHelper(EHelperID.PowerPoint, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Msg:
                            AddHelper(EHelperID.Outlook, src, dst);
                            break;
                        case FileType.Mpp:
                            AddHelper(EHelperID.Project, src, dst);
                            break;
                        case FileType.Xps:
                            CopyHelper();
                            break;
                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                        case FileType.Pdf:
                        case FileType.Cdr:
                        case FileType.J2k:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                    }
                    break;
                case FileType.Gif:
                    switch (src) {
                        case FileType.Psd:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddHelper(EHelperID.GPHelper, src, dst);
                            break;
                        default:
                            // Any other source goes to Gif through Tiff. A source with no Tiff
                            // route ends here with that route's failure code.
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.GPHelper, FileType.Tiff, dst)
                            });
                            break;
                    }
                    break;
                case FileType.Jpeg:
                case FileType.Tiff:
                case FileType.Png:
                    switch (src) {
                        case FileType.Doc:
                        case FileType.Xls:
                        case FileType.Ppt:
                        case FileType.DocX:
                        case FileType.XlsX:
                        case FileType.PptX:
                        case FileType.Odt:
                        case FileType.Ods:
                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                        case FileType.Html:
                        case FileType.Mht:
                        case FileType.Rtf:
                        case FileType.Wpd:
                        case FileType.Text:
                        case FileType.Csv:
                        case FileType.Cdr:
                            // For office and text sources, AddCodec2 first adds a one-step chain,
                            // and the route through PDF is then added as a fallback chain.
                            AddCodec2(new EHelperID[] { EHelperID.ABCPDF }, src, dst);
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.ABCPDF, FileType.Pdf, dst),
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                            });
                            break;
                        case FileType.Xps:
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            AddHelper(EHelperID.XPSHelper, src, dst);
                            break;
                        case FileType.Pdf:
                            AddHelper(EHelperID.PatagamesPdfium, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Psd:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddHelper(EHelperID.GPHelper, src, dst);
                            AddHelper(EHelperID.GDIImage, src, dst);
                            AddHelper(EHelperID.PatagamesPdfium, src, dst);
                            AddHelper(EHelperID.ABCPDF, src, dst);
                            break;
                        case FileType.Pcx:
                        case FileType.Wmf:
                        case FileType.Tga:
                        case FileType.WebP:
                            AddHelper(EHelperID.GPHelper, src, dst);
                            break;
                        // The clist chain is added only after the switch, so the chain from
                        // AddCodec2 comes first in chainList and is tried first.
                        case FileType.J2k:
                            AddHelper(EHelperID.GPHelper, src, dst);
                            AddCodec2(new EHelperID[] { EHelperID.ABCPDF }, src, dst);
                            break;
                        case FileType.Msg:
                        case FileType.Mpp:
                        case FileType.Xml:
                        case FileType.Eml:
                        case FileType.Svg:
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.ABCPDF, FileType.Pdf, dst),
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                            });
                            break;
                        case FileType.Dxf:
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf);
                            if (rc != ERetcode.rc_Ok)
                                return rc;
                            AddCodec1(new Tuple<EHelperID, FileType, FileType>[] {
                                new Tuple<EHelperID, FileType, FileType>(EHelperID.PatagamesPdfium, FileType.Pdf, dst)
                            });
                            break;
                    }
                    break;
                default:
                    // A destination type without a branch is reported as
                    // rc_FileFormatNotSupported, which differs from the code for an unsupported
                    // source.
                    return ERetcode.rc_FileFormatNotSupported;
            }

            // Debug only: lists registered helpers that could convert this pair but are not in the
            // routing table. The OCR helper is excluded from this report.
            foreach (Codec c in codecs) {
                if (!c.HasConversion(src, dst))
                    continue;
                EHelperID hid = c.helperId;
                if (hid == EHelperID.PatagamesOCR)
                    continue;
                // In two-step routes clist is empty, so every registered helper that can do src to
                // dst directly is reported.
                if (!clist.Exists((x) => { return x.helperId == c.helperId; }))
                    con.Debug(string.Format("{0}->{1}: Missing helper {2}\n", src, dst, c.helperId));
            }

            // Only the direct step is reordered by user preferences. For example, clist [A, B, C]
            // with preferences [C, A] becomes [C, A, B] after the moves, with cnt 2, and B is then
            // removed, leaving [C, A]. If no preferred helper is in clist, cnt stays 0 and the
            // list is kept whole.
            if (clist.Count > 0) {
                var pair = new Tuple<FileType, FileType>(clist[0].srcf, clist[0].dstf);
                if (userPreferences.ContainsKey(pair)) {
                    var preferredHelpers = userPreferences[pair];
                    int cnt = 0;
                    foreach (EHelperID h in preferredHelpers) {
                        var codec = clist.Find((x) => { return x.helperId == h; });
                        if (codec != null) {
                            clist.Remove(codec);
                            clist.Insert(cnt++, codec);
                        }
                    }
                    if(cnt > 0)
                        clist.RemoveRange(cnt, clist.Count - cnt);
                }
                // The direct chain is appended after any chains that AddCodec2 added earlier in
                // this call.
                lst.Add(clist);
                chainList.Add(lst);
                return ERetcode.rc_Ok;
            }

            return rc;

            // The local functions share clist and chainList with the enclosing call.
            bool AddHelper(EHelperID helper, FileType src1, FileType dst1)
            {
                return AddCodec(clist, helper, src1, dst1);
            }

            void CopyHelper()
            {
                // The copy codec is not looked up in codecs, so this step can be added with no
                // helper registered.
                clist.Add(new Codec((EProcID)ProcId.CopyFile));
            }

            // Appends one group of alternatives to the last chain. chainList is not empty here,
            // because this is only called after a recursive call returned rc_Ok, which in this
            // method always means a chain was added. If none of the helpers is registered, nothing
            // is appended.
            void AddCodec1(Tuple<EHelperID, FileType, FileType>[] cnvs)
            {
                var list = new List<Codec>();
                foreach (var cnv in cnvs)
                    AddCodec(list, cnv.Item1, cnv.Item2, cnv.Item3);
                if (list.Count > 0)
                    chainList.Last().Add(list);
            }

            // Adds a new one-group chain for a direct step, placed before any chains added later
            // in the same call.
            void AddCodec2(EHelperID[] hids, FileType src1, FileType dst1)
            {
                var list = new List<Codec>();
                foreach (var helper in hids)
                    AddCodec(list, helper, src1, dst1);
                if(!list.IsNullOrEmpty()) {
                    var chain = new List<List<Codec>>() { list };
                    chainList.Add(chain);
                }
            }
        }

        /// <summary>
        /// Looks up the registered codec by helper id, taking the first match, and if it reports
        /// both formats adds a copy bound to that pair. An unregistered helper returns false
        /// without a message; a registered one lacking the pair is logged at debug level.
        /// </summary>
        private bool AddCodec(List<Codec> clist, EHelperID hid, FileType src, FileType dst)
        {
            // try get codec by its id
            Codec codec = null;
            try {
                codec = codecs.Find((x) => { return x.helperId == hid; });
            }
            catch { }

            if (codec != null) {
                if (codec.HasConversion(src, dst)) {
                    clist.Add(new Codec(codec) { srcf = src, dstf = dst });
                    return true;
                }
                else
                    con.Debug(string.Format("{0}->{1}: Invalid conversion for helper {2}\n", src, dst, codec.helperId));
            }
            return false;
        }

        /// <summary>
        /// Registered codecs, one per helper that answered, filled by the constructor.
        /// </summary>
        internal List<Codec> codecs = new List<Codec>();
        /// <summary>
        /// Metadata for the file currently in Convert1, reset at the start of each Convert1 call.
        /// </summary>
        internal List<FileMetadataBase> metadataList;

        /// <summary>
        /// The chosen helper order for each source and destination pair, filled by
        /// SetConvertSettings and applied in BuildCodecChain1.
        /// </summary>
        internal Dictionary<Tuple<FileType, FileType>, List<EHelperID>> userPreferences = new Dictionary<Tuple<FileType, FileType>, List<EHelperID>>();

        /// <summary>
        /// Rebuilds userPreferences from entries named SetHelper_&lt;srcExt&gt;_&lt;dstExt&gt; in
        /// the ConvertSettings section. For SetHelper_doc_pdf, Substring(10) drops the 10-character
        /// prefix and leaves doc_pdf. Each part is resolved as a file type through a name such as
        /// A.doc, and the entry's values, read by index until an empty one, become the helper list.
        /// </summary>
        internal void SetConvertSettings(IniFile ini, ref string result, ref string errorDetails)
        {
            userPreferences.Clear();
            var names = ini.EnumNames("ConvertSettings", "SetHelper_");
            if (names != null) {
                foreach (string name in names) {
                    // Names of 13 characters or fewer, such as SetHelper_a_b, are skipped.
                    if (name.Length > 13) {
                        var strs = name.Substring(10).Split('_');
                        FileType srcf, dstf;
                        if (strs.Length >= 2 && mw.fileInfo.GetFileType("A." + strs[0], out srcf, false) == ERetcode.rc_Ok && mw.fileInfo.GetFileType("A." + strs[1], out dstf, false) == ERetcode.rc_Ok) {
                            var helpers = new List<EHelperID>();
                            int idx = 0;
                            while (true) {
                                var sid = ini.GetString("ConvertSettings", name, "", idx);
                                if (sid.IsNullOrEmpty())
                                    break;
                                // A value that does not parse as a helper id, ignoring case, is
                                // skipped but does not stop the loop; only an empty value ends it.
                                var hid = StringExtensions.TryEnumParse<EHelperID>(sid, (EHelperID)HelperId.Unknown, true);
                                if (hid != (EHelperID)HelperId.Unknown)
                                    helpers.Add(hid);
                                ++idx;
                            }
                            // A pair with no valid helpers is not added, and for duplicate pairs
                            // the first entry wins.
                            if (helpers.Count > 0) {
                                var pair = new Tuple<FileType, FileType>(srcf, dstf);
                                if (!userPreferences.ContainsKey(pair))
                                    userPreferences.Add(pair, helpers);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Lists every registered helper whose reported formats cover the pair, in registration
        /// order, regardless of the routing table.
        /// </summary>
        public List<EHelperID> GetConvertHelpers(FileType src, FileType dst)
        {
            var hids = new List<EHelperID>();
            foreach(Codec codec in codecs) {
                if (codec.HasConversion(src, dst))
                    hids.Add(codec.helperId);
            }
            return hids;
        }

        /// <summary>
        /// True if any registered helper reports the pair directly; multi-step routes are not
        /// considered.
        /// </summary>
        public bool HasConversion(FileType src, FileType dst)
        {
            foreach (Codec codec in codecs) {
                if (codec.HasConversion(src, dst))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Uses only the routing table, with no job ini, so the OCR, edit and append groups added
        /// by BuildCodecChain are left out. chainList is returned for display only.
        /// </summary>
        public bool CanConvert(FileType src, FileType dst, out List<List<List<Codec>>> chainList /*for information only*/)
        {
            chainList = new List<List<List<Codec>>>();
            if (BuildCodecChain1(null, chainList, src, dst) == ERetcode.rc_Ok)
                return true;
            return false;
        }

        /// <summary>get all srcFormats-list, grouped by a specific format from the dstFormats-list</summary>
        public ERetcode GetConversionsForFormatList(List<FileType> dstFormats, out List<List<FileType>> srcFormats)
        {
            // Holds one source list per destination, even when that list is empty.
            // rc_InvalidConversion is returned only when dstFormats itself is empty.
            srcFormats = new List<List<FileType>>();
            foreach(FileType dst in dstFormats) {
                var slist = new List<FileType>();
                srcFormats.Add(slist);
                // Every FileType value is tried as a source, each one through a full CanConvert.
                foreach(FileType src in Enum.GetValues(typeof(FileType))) {
                    List<List<List<Codec>>> cnv;
                    if(CanConvert(src, dst, out cnv))
                        slist.Add(src);
                }
            }
            return srcFormats.IsEmpty() ? ERetcode.rc_InvalidConversion : ERetcode.rc_Ok;
        }


        /// <summary>
        /// get all srcFormats-list from the FCH plugins
        /// </summary>
        public ERetcode GetConversionsForFormat(FileType dst, out List<Tuple<FileType, List<EHelperID>>> srcFormats)
        {
            // srcFormats stays null, with rc_InvalidConversion, when no registered helper converts
            // anything directly to dst. Otherwise each entry pairs a source type with its helpers.
            srcFormats = null;
            foreach (FileType src in Enum.GetValues(typeof(FileType))) {
                var hids = new List<EHelperID>();
                foreach(Codec codec in codecs) {
                    if(codec.HasConversion(src, dst))
                        hids.Add(codec.helperId);
                }
                if(hids.Count > 0) {
                    if(srcFormats == null)
                        srcFormats = new List<Tuple<FileType, List<EHelperID>>>();
                    srcFormats.Add(new Tuple<FileType, List<EHelperID>>(src, hids));
                }
            }
            return srcFormats == null ? ERetcode.rc_InvalidConversion : ERetcode.rc_Ok;
        }


        /// <summary>get all srcFormats-list; works like a CanConvert function, but returns all src formats</summary>
        public ERetcode GetConversionsForFormat(out List<Tuple<FileType, List<List<List<Codec>>>>> cnv, FileType dst)
        {
            // Works like CanConvert run over every source type. cnv stays null, with
            // rc_InvalidConversion, when no route to dst exists.
            cnv = null;
            foreach (FileType src in Enum.GetValues(typeof(FileType))) {
                List<List<List<Codec>>> chainList;
                if (CanConvert(src, dst, out chainList)) {
                    if (cnv == null)
                        cnv = new List<Tuple<FileType, List<List<List<Codec>>>>>();
                    cnv.Add(new Tuple<FileType, List<List<List<Codec>>>>(src, chainList));
                }
            }
            return cnv == null ? ERetcode.rc_InvalidConversion : ERetcode.rc_Ok;
        }
    }
}
