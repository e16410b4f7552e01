/*
 * Prints one document described by an ini job through external print helpers, and reports each
 * file that was actually printed. PrintFile reads the "Query" section and stores a snapshot of it
 * in originalIni. It then calls TryPrintAttachments, PrintCoverPage and PrintFile1 in the order
 * chosen by the PrintAttachments and CoverPageMode values, and stops at the first non-OK return
 * code. PrintFile1 gets an ordered helper chain from GetHelpersForPrint and tries each helper in
 * turn; the Cnv2Pdf entry first converts the file to PDF and then prints that with a second chain.
 * The fields copies, cpm, printCoverPage, coverPageTemplate and originalIni are set by PrintFile
 * and read by the methods it calls. FormatsAndHelpers is built lazily from probes of every enabled
 * helper, and GetPrintFormats reports it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;

using CaldaZa;
using ITaskProc = CaldaZa.ITaskProc;
using Utils;
using Archive = Utils.Archive;
using static Utils.Paper;

using HelperID = Utils.HelperId;
using PrintAttachments = Utils.PrintAttachments;
using SortAttachments = Utils.SortAttachments;

namespace TaskLauncher {
    class PrintWrapper {
        /// <summary>
        /// Needs Application.Current.MainWindow to be a MainWindow; otherwise mw is null and
        /// reading mw.log throws a NullReferenceException.
        /// </summary>
        internal PrintWrapper() {
            mw = Application.Current.MainWindow as MainWindow;
            log = mw.log;
        }

        /// <summary>
        /// Kept for the life of the instance. GetPrintHelpersForFormat compares requested duplex
        /// and tray values with this printer's current Duplex and default paper source, so it must
        /// be pointed at the job's printer first.
        /// </summary>
        PrinterSettings printerSettings = new PrinterSettings();

        /// <summary>
        /// On success, result receives the output ini as text and the method returns rc_Ok. On
        /// failure it returns the first failing code and leaves result untouched, while
        /// errorDetails gathers text from the called methods. The PrintOnlyAttachments path also
        /// returns without writing result.
        /// </summary>
        internal Utils.ERetcode PrintFile(Utils.IniFile ini, ref string result, ref string errorDetails) {
            {
                string printerName = ini.GetString("Query", "PrinterName", "");
                // Assigns the name only when it differs from the printer already selected by an
                // earlier call.
                if(printerSettings.PrinterName != printerName) {
                    printerSettings.PrinterName = printerName;
                }
            }
            printCoverPage = ini.GetBool("Query", "PrintCoverPage", false);
            // The template is read only when cover pages are enabled; otherwise it is null, and
            // PrintCoverPage then prints nothing.
            coverPageTemplate = printCoverPage? ini.GetBlob("Query", "CoverPageTemplate")?.ToUnicodeString(""): null;
            // A missing key means attachments are printed after the main document.
            Utils.PrintAttachments printAttachs = (Utils.PrintAttachments)ini.GetInt("Query", "PrintAttachments", (int)Utils.PrintAttachments.AfterMainDocument);
            copies = ini.GetInt("Query", "Copies", 1);
            cpm = (Utils.CoverPageMode)ini.GetInt("Query", "CoverPageMode", (int)Utils.CoverPageMode.OneCoverForAllCopies);
            // Example: Copies=3 with cover pages on and a non-empty template keeps
            // CoverForEachCopy, which gives cover, document, cover, document, cover, document as
            // six one-copy jobs. Copies=1, cover pages off, or no template falls back to a single
            // batch.
            if(cpm == Utils.CoverPageMode.CoverForEachCopy) {
                //  single copy || without cover page || a template is not specified => no need in double batch
                if(copies == 1 || !printCoverPage || coverPageTemplate.IsNullOrEmpty()) {
                    cpm = Utils.CoverPageMode.OneCoverForAllCopies;
                }
            }
            // This is also the path used to name the cover file and to build the reported paths at
            // the end.
            string filepath = ini.GetString("Query", "Filepath", ""); //...to the printed file
            //Keep clear ini for using
            this.originalIni = ini.Clone();
            // Each entry holds the printed path, the detected file type and the page count the
            // helper reported. PrintFile1 adds one entry per successful print, cover pages
            // included.
            List<Tuple<string, Utils.FileType, int>> stat = new List<Tuple<string, FileType, int>>();//actualy printed files
            //1) try print attachments first if nedded
            int attCount = 0;
            ERetcode rc = ERetcode.rc_UndefinedError;
            // Attachments are printed before the main file for BeforeMainDocument, and they are
            // the only output for PrintOnlyAttachments.
            if((printAttachs == PrintAttachments.BeforeMainDocument) || (printAttachs == PrintAttachments.PrintOnlyAttachments)) {
                rc = TryPrintAttachments(ini, stat, ref errorDetails, out attCount);
                if(rc != 0) {
                    return rc;
                }
                // The attachment loop left the last attachment's path in Filepath, and possibly
                // Copies changed, so the main print starts again from the snapshot.
                ini = this.originalIni.Clone();//for printing of the main file needs clean ini
            }
            if(printAttachs == PrintAttachments.PrintOnlyAttachments) {
                // attCount is the number of attachments the main window counted, not the number
                // printed; zero means there was nothing to print.
                if(attCount == 0) {
                    return ERetcode.rc_NoErr_NothingToDo; //"No attachments..."
                } else {
                    return rc;
                }
            }
            //2a) print cover page before if needed, double batch
            if(printCoverPage && cpm == CoverPageMode.CoverForEachCopy) {
                // Each PrintFile1 call inside the loop prints one copy, and the loop supplies the
                // repeats; Copies is put back afterwards for the attachments that follow.
                ini.SetInt("Query", "Copies", 1);
                for(int copyId = 0; copyId < copies; ++copyId) {
                    rc = PrintCoverPage(filepath, stat, ref errorDetails);
                    if(rc != 0) {
                        return rc;
                    }
                    rc = PrintFile1(ini, stat, ref errorDetails);
                    if(rc != 0) {
                        return rc;
                    }
                }
                //return
                ini.SetInt("Query", "Copies", copies);
            } else {
                //2b) print cover page before if needed, single batch
                if(printCoverPage) {
                    // In a single batch the cover prints once, before the main file. The cover job
                    // ini has no Copies key, so it prints one copy, while the main file prints
                    // every copy through the helper.
                    rc = PrintCoverPage(filepath, stat, ref errorDetails);
                    if(rc != 0) {
                        return rc;
                    }
                }
                //3) print main file
                rc = PrintFile1(ini, stat, ref errorDetails);
                if(rc != 0) {
                    return rc;
                }
            }
            //4) try print attachments at end of the job...
            if(printAttachs == PrintAttachments.AfterMainDocument) {
                int endAttCount;
                rc = TryPrintAttachments(ini, stat, ref errorDetails, out endAttCount);
                if(rc != 0) {
                    return rc;
                }
            }
            // The incoming ini object is reused as the output, so it is emptied before the Result
            // and per-file sections are written.
            ini.Clear();//Keep clear ini for using
            ini.SetInt("Result", "Retcode", (int)rc);
            // The count includes cover pages and attachments, because each successful print added
            // an entry.
            ini.SetInt("Result", "PrintedFiles", stat.Count);
            int i = 0;
            foreach(var f in stat) {
                string key = String.Format("F_{0}", i++);
                // Entries other than the main file (cover temp files and extracted attachments)
                // are reported under their own file name in the main file's folder. Example: main
                // C:\in\a.docx and attachment <temp>\x.pdf give C:\in\x.pdf, under keys F_0, F_1
                // and so on in print order.
                if(filepath == f.Item1) {
                    ini.SetString(key, "Path", f.Item1);
                } else {
                    ini.SetString(key, "Path", LongPath.Combine(LongPath.GetDirectoryName(filepath), LongPath.GetFileName(f.Item1)));
                }
                ini.SetInt(key, "Type", (int)f.Item2);
                ini.SetInt(key, "Pages", f.Item3);
            }
            result = ini.ToString();
            return ERetcode.rc_Ok;
        }
        /// <summary>
        /// These four fields are overwritten at the start of every PrintFile call and are read by
        /// PrintCoverPage, TryPrintAttachments and PrintFile1 during that call.
        /// </summary>
        int copies;
        Utils.CoverPageMode cpm;
        bool printCoverPage;
        string coverPageTemplate;
        /// <summary>
        /// Expands the cover template with macros for the given source path, the CustomText value
        /// and the total copy count. It writes the result to a temporary .cover.html file and
        /// prints it through PrintFile1 with a separate job ini. Returns rc_Ok without printing
        /// when cover pages are off or the template is empty. If an exception is thrown, its text
        /// goes to errorDetails and the method returns rc_PrintError.
        /// </summary>
        private ERetcode PrintCoverPage(string filepath, List<Tuple<string, Utils.FileType, int>> stat, ref string errorDetails) {
            if(!printCoverPage || coverPageTemplate.IsNullOrEmpty()) {
                return ERetcode.rc_Ok;
            }
            ERetcode rc = ERetcode.rc_PrintError;
            string tmpFilepath = null;
            try {
                // The name comes from the source path, so an attachment's cover is named after the
                // attachment. The finally block deletes the file after each print, so repeated
                // covers can reuse the same path.
                tmpFilepath = LongPath.Combine(mw.tempFolderPath, LongPath.GetFileNameWithoutExtension(filepath) + ".cover.html");
                string expanded = new Utils.MacrosWrapper() {
                    srcFilepath = filepath,
                    customText = originalIni.GetString("Query", "CustomText", ""),
                    copies = this.copies,
                }.Expand(coverPageTemplate);
                LongFile.WriteAllText(tmpFilepath, expanded, System.Text.Encoding.UTF8);
                //(re)create job
                Utils.IniFile jobIni = new IniFile();
                // The job ini is built from scratch, so the main job's settings (page range,
                // copies, scale and so on) do not reach the cover. Only the entries copied here
                // are carried over.
                jobIni.SetString("Query", "Filepath", tmpFilepath);
                // This flag makes Convert2Pdf give the intermediate PDF an explicit page size if
                // the cover goes through the Cnv2Pdf route.
                jobIni.SetBool("Query", "ThisIsAdditionalPage", true);
                jobIni.CopyEntryFrom(originalIni, "Query", "PrinterName");
                jobIni.CopyEntryFrom(originalIni, "Query", "PrinterRawDevmode");
                //  cover page contruction:
                Utils.SourceTrayId coversTray = (Utils.SourceTrayId)originalIni.GetInt("Query", "CoversTrayID", (int)Utils.SourceTrayId.AsInPrinter);
                // AsInPrinter for covers means the cover uses the document's own SourceTrayID
                // (default PageSizeBased); any other value selects the cover tray directly.
                if(coversTray == Utils.SourceTrayId.AsInPrinter) {
                    jobIni.SetInt("Query", "SourceTrayID", originalIni.GetInt("Query", "SourceTrayID", (int)Utils.SourceTrayId.PageSizeBased));
                } else {
                    jobIni.SetInt("Query", "SourceTrayID", (int)coversTray);
                }
                jobIni.CopyEntryFrom(originalIni, "Query", "AdditionalPaperSize");
                // Returning from inside try still runs finally, so the temp file is deleted after
                // PrintFile1 has finished with it.
                return PrintFile1(jobIni, stat, ref errorDetails);
            } catch(Exception ex) {
                errorDetails += ex.ToString() + "\n";
            } finally {
                Func.DeleteFile(tmpFilepath);
            }
            // Reached only after an exception, when rc still holds rc_PrintError.
            return rc;
        }
        Utils.IniFile originalIni;
        MainWindow mw;
        MainWindow.TPLog log;
        /// <summary>
        /// Counts and extracts the attachments of the file named in ini into a temp folder, then
        /// prints each extracted entry in the returned order with the same cover-page handling as
        /// PrintFile. It overwrites Filepath, and sometimes Copies, in the ini it receives, so the
        /// caller must restore ini before reusing it. An exception is logged rather than added to
        /// errorDetails, and the method returns rc_PrintError.
        /// </summary>
        ERetcode TryPrintAttachments(Utils.IniFile ini, List<Tuple<string, Utils.FileType, int>> stat, ref string errorDetails, out int attCount) {
            attCount = 0;
            //1) Try extract attachments...
            SortAttachments sortAttachs = (SortAttachments)ini.GetInt("Query", "SortAttachments", (int)SortAttachments.Name);
            // This is re-read from ini because the caller's local value is not passed in; Ignore
            // ends the method with attCount 0.
            Utils.PrintAttachments printAttachs = (Utils.PrintAttachments)ini.GetInt("Query", "PrintAttachments", (int)Utils.PrintAttachments.AfterMainDocument);
            if(printAttachs == Utils.PrintAttachments.Ignore) {
                return ERetcode.rc_Ok;
            }
            string tempFolderForAnyPurpose = null;
            ERetcode rc = ERetcode.rc_Ok;
            try {
                string filepath = ini.GetString("Query", "Filepath", "");
                // File types that cannot hold attachments return rc_Ok with attCount 0 without
                // touching the file.
                if(FilesInfo.CanHasAttachments(filepath)) {
                    attCount = mw.GetAttachmentsCount(filepath, ini);
                    if(attCount > 0) {
                        List<Archive.Entry> fileList = null;
                        // expandSingleFolder is false only when attachments are printed before the
                        // main document.
                        rc = mw.ExtractContentToTempFolder(
                                            filepath,
                                            ini.GetStringList("Query", "SrcPwd"),
                                            out tempFolderForAnyPurpose,
                                            out fileList,
                                            ini.GetStringList("Query", "ExtractIncludeMask"),
                                            ini.GetStringList("Query", "ExtractExcludeMask"),
                                            sortAttachs,
                                            expandSingleFolder: printAttachs != Utils.PrintAttachments.BeforeMainDocument
                                            );
                        // A successful extraction that yields no entries returns rc_Ok while
                        // attCount stays positive, so PrintOnlyAttachments then reports that
                        // result rather than NothingToDo.
                        if(rc != ERetcode.rc_Ok || fileList.IsNullOrEmpty()) { //nothing to print
                            return rc;
                        }
                        //2) Try print attachments...
                        foreach(Archive.Entry attachment in fileList) {
                            // Each copy pairs a cover with the attachment; the cover macros see
                            // the attachment's path rather than the main file's.
                            if(printCoverPage && cpm == CoverPageMode.CoverForEachCopy) {
                                ini.SetInt("Query", "Copies", 1);
                                for(int copyId = 0; copyId < copies; ++copyId) {
                                    rc = PrintCoverPage(attachment.path, stat, ref errorDetails);
                                    if(rc != 0) {
                                        return rc;
                                    }
                                    // PrintCoverPage uses its own job ini, so Filepath only needs
                                    // to be set here, before PrintFile1 reads it.
                                    ini.SetString("Query", "Filepath", attachment.path);
                                    rc = PrintFile1(ini, stat, ref errorDetails);
                                    if(rc != ERetcode.rc_Ok) {
                                        return rc;
                                    }
                                }
                                //return
                                ini.SetInt("Query", "Copies", copies);
                            } else {
                                if(printCoverPage) {
                                    rc = PrintCoverPage(attachment.path, stat, ref errorDetails);
                                    if(rc != 0) {
                                        return rc;
                                    }
                                }
                                ini.SetString("Query", "Filepath", attachment.path);
                                rc = PrintFile1(ini, stat, ref errorDetails);
                                if(rc != ERetcode.rc_Ok) {
                                    return rc;
                                }
                            }
                        }
                    }
                }
            } catch(Exception ex) {
                log.Error(ex.ToString() + "\n");
                rc = ERetcode.rc_PrintError;
            } finally {
                // Runs on every exit path, including the early returns inside the loop, so
                // extracted files are removed after the attempt.
                Func.DeleteFolder(tempFolderForAnyPurpose);//kill temp folder with files
            }
            return rc;
        }

        /// <summary>
        /// Prints the file named in ini's Filepath. It detects the file type, builds the helper
        /// chain and the exchange object, and tries each helper until one succeeds or a stop
        /// condition is met. A success adds one stat entry, writes Ok and the elapsed time to the
        /// console, and returns rc_Ok. Temp folders created by Cnv2Pdf attempts are deleted in
        /// finally. An exception appends its message to errorDetails and returns
        /// rc_PluginMayBeDamaged without any console output.
        /// </summary>
        private ERetcode PrintFile1(Utils.IniFile ini, List<Tuple<string, Utils.FileType, int>> stat, ref string errorDetails) {
            DateTime dt1 = DateTime.Now;
            ERetcode rc = ERetcode.rc_UndefinedError;
            List<string> tempFolders = new List<string>();
            try {
                string filepath = ini.GetString("Query", "Filepath", "");
                if(filepath.IsNullOrEmpty()) {
                    return ERetcode.rc_InternalError;
                }
                FileType srcf;
                mw.fileInfo.GetFileType(filepath, out srcf, false);
                List<HelperID> hlpList;
                // A type that has no entry in FormatsAndHelpers gives rc_FileFormatNotSupported,
                // which is logged as a warning and returned.
                rc = GetHelpersForPrint(ini, srcf, out hlpList);
                if(rc != 0) {
                    log.Warning("TL.\"" + LongPath.GetFileName(filepath) + "\" can't detect print engine\n");
                    return rc;
                }
                if(hlpList.IsNullOrEmpty()) {
                    return ERetcode.rc_FileFormatNotSupported; //"Can't find external helper for this type of file"
                }
                string log4Print = String.Format("TL.Print \"{0}\" on \"{1}\", Helper={2}\n",
                                                 filepath, ini.GetString("Query", "PrinterName", "?"),
                                                 hlpList[0]);
                log.Log(log4Print);
                // The settings come from the current ini, so a Copies value forced to 1 by the
                // per-copy loops takes effect here.
                var pde = new ITaskProc.Print_DataExchange {
                    sFile = filepath,
                    jobIniFile = null,
                    bStartNewPrintSession = ini.GetBool("Query", "StartPrintSession", false),
                    PrintSettings = GetPrintSettingsFromIni(ini),
                };
                pde.saPassword.UnionWithCheckNull(ini.GetStringList("Query", "SrcPwd"));
                pde.mw.srcFilepath = filepath;
                pde.mw.customText = ini.GetString("Query", "CustomText", "");
                // Uses the copies field, the total requested, rather than the ini value that may
                // be 1, so the copy count seen by macros stays the same in per-copy mode.
                pde.mw.copies = copies;

                // Checked after the settings are built and before any helper runs; an empty
                // PrinterName ends the job.
                if(pde.PrintSettings.sPrinterName.IsNullOrEmpty()) {
                    return ERetcode.rc_InvalidPrinterName;
                }
                int n = 0;
                foreach(Utils.HelperId hid in hlpList) {
                    n++;
                    // A failed Cnv2Pdf attempt always moves on to the next helper, even for
                    // password errors. If it is the last entry, the loop ends with its failing rc.
                    if(hid == HelperId.Cnv2Pdf) {//For Convert2Pdf special algorithm
                        log.Info(String.Format("({0})Try print using Cnv2PDF\n", n));
                        rc = PrintWithConvert2Pdf(filepath, pde, srcf, ini, ref stat, ref tempFolders);
                        if(rc != ERetcode.rc_Ok) {
                            continue;
                        } else {
                            break;
                        }
                    }
                    //Ordinary algorithm for all other cases
                    pde.helperID = (ITaskProc.EHelperID)hid;
                    // This helper reads its scale mode from the "EXCEL" section with Fit as the
                    // default. Every other helper uses the Query value with AsIs as the default,
                    // overwriting what GetPrintSettingsFromIni set.
                    if(pde.helperID == ITaskProc.EHelperID.Excel) {
                        //NB: may be update procedures Priority & order in a future
                        pde.PrintSettings.nScaleMode = (ITaskProc.EScaleMode)ini.GetInt("EXCEL", "ScaleMode", (int)ITaskProc.EScaleMode.Fit);
                    } else {
                        pde.PrintSettings.nScaleMode = (ITaskProc.EScaleMode)ini.GetInt("Query", "ScaleMode", (int)ITaskProc.EScaleMode.AsIs);
                    }
                    log.Info(String.Format("({0})Try print with {1}\n", n, hid));
                    // The helper log is cleared before each attempt and appended with its code
                    // afterwards, so every attempt's output is recorded separately.
                    log.ClearTPLog();
                    rc = (ERetcode)mw.tpImpl.PrintFile(ref pde);
                    log.AppendTPLog(rc);
                    if(rc == ERetcode.rc_Ok) {
                        stat.Add(new Tuple<string, Utils.FileType, int>(filepath, srcf, pde.nPrintedPages));
                        break;
                    } else if(rc == ERetcode.rc_IncorrectPassword ||
                              rc == ERetcode.rc_NeedsPassword ||
                              !pde.bCanTryAnotherHelper || //"Do not try altanate helpers" - in this case if error then correctness of result is unknown
                              hid == hlpList.Last()) {
                        break;
                    }
                    log.Warning("TL.Error: " + Func.GetErrorCodeString(rc) + "\nTry another helper\n");
                }
            } catch(Exception ex) {
                errorDetails += "\n" + ex.Message;
                return ERetcode.rc_PluginMayBeDamaged;
            } finally {
                tempFolders.ForEach(x => Func.DeleteFolder(x));//from Convert2Pdf
            }
            // Elapsed time is printed as hh:mm:ss.fff, for example 00:00:03.250 for three and a
            // quarter seconds.
            if(rc == ERetcode.rc_Ok) {
                mw.con.Ok(" Ok \n");
                log.Info(String.Format("TL.Time spent: {0:hh\\:mm\\:ss\\.fff}\n", DateTime.Now - dt1));
            } else {
                mw.con.Error("TL.Error: " + errorDetails + "\n" + Func.GetErrorCodeString(rc) + "\n");
            }
            // Lets queued UI work run between print jobs so the console output shows up.
            DispatcherHelper.DoEvents();
            return rc;
        }

        /// <summary>
        /// Converts pde.sFile to PDF through Convert2Pdf and prints the PDF with a chain built for
        /// FileType.Pdf. That chain never contains Cnv2Pdf, because the table adds Cnv2Pdf only for
        /// non-PDF types. Unlike PrintFile1, it stops only on success or at the last helper. A
        /// success is recorded against the original path and source type, not the PDF.
        /// </summary>
        private ERetcode PrintWithConvert2Pdf(string filepath, ITaskProc.Print_DataExchange pde, FileType srcf, Utils.IniFile ini, ref List<Tuple<string, FileType, int>> stat, 
                                              ref List<string> tempFolders) {
            // On success pde.sFile points at the converted PDF; the folder holding it is listed in
            // tempFolders for the caller to delete.
            ERetcode rc = Convert2Pdf(ref pde.sFile, ini, ref tempFolders);
            if(rc != ERetcode.rc_Ok) {
                return rc;
            }
            //
            List<HelperID> helpers;
            // The suffix "2" marks this chain's lines in the log. Because the type is Pdf, the
            // watermark shortcut in GetHelpersForPrint does not apply here.
            rc = GetHelpersForPrint(ini, FileType.Pdf, out helpers, "2");
            if(rc != ERetcode.rc_Ok) {
                log.Warning("TL.\"" + LongPath.GetFileName(filepath) + "\" can't detect print engine-PDF\n");
                return rc;
            }
            foreach(Utils.HelperId hid in helpers) {
                pde.helperID = (ITaskProc.EHelperID)hid;
                log.ClearTPLog();
                rc = (ERetcode)mw.tpImpl.PrintFile(ref pde);
                log.AppendTPLog(rc);
                if(rc == ERetcode.rc_Ok) {
                    stat.Add(new Tuple<string, FileType, int>(filepath, srcf, pde.nPrintedPages));
                    break;
                }
                if(hid == helpers.Last()) {
                    break;
                }
                log.Warning("TL.Error: " + Func.GetErrorCodeString(rc) + "\nTry another helper\n");
            }
            //Transfer result filepath to caller
            pde.sFile = filepath;
            //
            return rc;
        }
        /// <summary>
        /// Runs a ConvertFile job into a new unique "prn" folder under the temp path. The folder is
        /// added to tempFolders at once, so it is deleted even if conversion fails. On success
        /// filepath is replaced with the first output file. Password, extract masks and
        /// rasterization resolution are copied from the print job.
        /// </summary>
        private ERetcode Convert2Pdf(ref string filepath, Utils.IniFile ini, ref List<string> tempFolders) {
            string resultFolderPath = Func.GetUniqueFolder(mw.tempFolderPath, "prn", true);
            tempFolders.Add(resultFolderPath);
            string infoMessages = "";

            Utils.IniFile cnvOpts = new Utils.IniFile(); //job options
            cnvOpts.SetString("Query", "Verb", "ConvertFile");
            cnvOpts.SetString("Query", "OutFolder", resultFolderPath);

            Func.SetFileType(cnvOpts, "Query", "OutFormat", mw.fileInfo, FileType.Pdf);
            cnvOpts.SetInt("Query", "ExistingFileActions", 0);
            //
            cnvOpts.CopyEntryFrom(ini, "Query", "RasterizationResolution");
            cnvOpts.CopyEntryFrom(ini, "Query", "SrcPwd");
            //
            cnvOpts.CopyEntryFrom(ini, "Query", "ExtractIncludeMask");
            cnvOpts.CopyEntryFrom(ini, "Query", "ExtractExcludeMask");
            //
            cnvOpts.SetString("Query", "Filepath", filepath);
            // Grayscale is set to true only when the requested ColorMode is exactly Grayscale.
            cnvOpts.SetBool("Query", "Grayscale", ini.GetInt("Query", "ColorMode", (int)CaldaZa.ITaskProc.EPrinterColorMode.AsInPrinter) == (int)CaldaZa.ITaskProc.EPrinterColorMode.Grayscale);
            // Cover pages are HTML and so have no page size of their own, so the intermediate PDF
            // is given the AdditionalPaperSize. A Default or Unknown value falls back to a copy of
            // the region's default paper, measured in inches.
            if(ini.GetBool("Query", "ThisIsAdditionalPage", false)) {
                //we needs recreate page &cover paper when creating intermediate PDF
                var paperSize = PD.FromIni(ini, "Query", "AdditionalPaperSize", "Default");
                if(paperSize.format == Format.Default || paperSize.format == Format.Unknown) {
                    paperSize = Paper.GetDefaultPaperForRegion().Clone();
                }
                // set paper size of new PDF
                cnvOpts.SetFloat("Query", "Pdf.PageCreationWidth", paperSize.inchX);
                cnvOpts.SetFloat("Query", "Pdf.PageCreationHeight", paperSize.inchY);
            }
            List<string> resultFiles = new List<string>();
            //
            log.Log("Print-Convert2Pdf \"" + filepath + "\", out folder: \"" + resultFolderPath + "\"\n");
            List<Archive.Entry> multiFiles;
            // multiFiles and infoMessages are not used after the call.
            ERetcode rc = mw.ConvertFile(cnvOpts, resultFiles, ref infoMessages, out multiFiles);
            if(rc != ERetcode.rc_Ok) {
                return rc;
            }
            //send result
            if(resultFiles.IsNullOrEmpty()) {
                return ERetcode.rc_FileListIsEmpty; //No file to print
            }
            // Only the first output file is printed; any others stay in the temp folder until it
            // is deleted.
            filepath = resultFiles[0];
            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Returns the helper chain for fileType. A non-PDF file with PrintTextWatermark enabled
        /// gets a chain of Cnv2Pdf alone. Otherwise it takes the chain from
        /// GetPrintHelpersForFormat and moves the helper named by a matching SetHelper_&lt;type&gt;
        /// key to the front, if that helper is in the chain.
        /// </summary>
        private ERetcode GetHelpersForPrint(Utils.IniFile ini, Utils.FileType fileType, out List<HelperID> result, string suffix = "") {
            result = null;
            if(fileType != FileType.Pdf && ini.GetBool("PrintTextWatermark", "Enabled", false)) {
                result = new List<HelperID> { HelperID.Cnv2Pdf };
                return ERetcode.rc_Ok;
            }
            HelperID preferred = HelperID.Unknown;
            List<string> helperKeys = ini.EnumNames("Query", "SetHelper_");
            if(helperKeys != null) {
                foreach(string key in helperKeys) {
                    // The text after the prefix is compared with the enum name ignoring case, so
                    // SetHelper_docx matches FileType.DocX. The first matching key wins.
                    if(fileType.ToString().Equals(key.Substring("SetHelper_".Length), StringComparison.InvariantCultureIgnoreCase)) {
                        preferred = ini.GetEnum<HelperID>("Query", key, HelperID.Unknown);
                        break;
                    }
                }
            }
            ERetcode rc = GetPrintHelpersForFormat(ini, fileType, out result, suffix);
            // preferred stays Unknown when no key matches, and the chain is left as it is unless
            // it contains Unknown.
            if(rc == ERetcode.rc_Ok && result.Contains(preferred)) {
                OrderByPriority(result, preferred);
            }
            return rc;
        }

        /// <summary>
        /// Copies the table order for fileType into a new list, then postpones each helper that
        /// lacks a feature the job needs. Postponed helpers go after the accepted ones in their
        /// original order, so none is dropped. Example: table [A, B, Cnv2Pdf] with duplex requested
        /// and A lacking it gives [B, Cnv2Pdf, A]. Returns 0 after the type check.
        /// </summary>
        internal ERetcode GetPrintHelpersForFormat(Utils.IniFile ini, Utils.FileType fileType, out List<HelperID> result, string suffix) {
            result = null;
            if(!FormatsAndHelpers.ContainsKey(fileType)) {
                return ERetcode.rc_FileFormatNotSupported; //"Can't find external helper for this type of file"
            }
            result = new List<HelperID>();
            List<HelperID> postponed = new List<HelperID>();
            foreach(var hid in FormatsAndHelpers[fileType]) {
                // Cnv2Pdf is accepted without any feature check, keeping its place in the table
                // order.
                if(hid == HelperID.Cnv2Pdf) {
                    log.Info(String.Format("PrintHelper{1} \"{0}\" accepted\n", hid, suffix));
                    result.Add(hid);
                    continue;
                }
                CaldaZa.ITaskProc.EDuplexMode duplex = (CaldaZa.ITaskProc.EDuplexMode)ini.GetInt("Query", "DuplexMode", (int)CaldaZa.ITaskProc.EDuplexMode.AsInPrinter);
                // The requested mode is cast to the printing Duplex enum and compared with the
                // printer's current setting; only a difference requires the helper to support
                // duplex.
                if(duplex != ITaskProc.EDuplexMode.AsInPrinter && printerSettings.Duplex != (Duplex)duplex) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintDuplex, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: Duplex\n", hid, suffix));
                        continue;
                    }
                }
                if(ini.GetBool("Query", "PrintAsImage", false)) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintAsImage, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: PrintAsImage\n", hid, suffix));
                        continue;
                    }
                }
                // -1 is the value used when no paper size was requested, so only an explicit ID
                // requires the feature.
                if(ini.GetInt("Query", "PaperSizeID", -1) != -1) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintPaperSizeID, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: PaperSizeID\n", hid, suffix));
                        continue;
                    }
                }
                int tray = ini.GetInt("Query", "SourceTrayID", (int)Utils.SourceTrayId.PageSizeBased);
                // The PageSizeBased default requires tray selection by paper size. An explicit
                // tray requires tray selection only when it differs from the printer's default
                // paper source, and AsInPrinter requires nothing.
                if(tray == (int)Utils.SourceTrayId.PageSizeBased) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: SelectSrcTrayByPaperSize\n", hid, suffix));
                        continue;
                    }
                } else if(tray != (int)Utils.SourceTrayId.AsInPrinter && tray != printerSettings.DefaultPageSettings.PaperSource.RawKind) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintSelectSrcTray, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: SelectSrcTray\n", hid, suffix));
                        continue;
                    }
                }
                if(ini.GetInt("Query", "ColorMode", (int)CaldaZa.ITaskProc.EPrinterColorMode.AsInPrinter) == (int)CaldaZa.ITaskProc.EPrinterColorMode.Grayscale) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintInGrayscale, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: PrintInGrayscale\n", hid, suffix));
                        continue;
                    }
                }
                // The collage settings are parsed again for every helper; only an enabled collage
                // requires the feature.
                TaskProcessor.Communicator.Tp_PagesCollage pc = TaskProcessor.Communicator.Tp_PagesCollage.FromIni(ini, "PagesCollage", "");
                if(pc.enabled) {
                    if(!HasFeatureForFormat(hid, ITaskProc.EProcID.PrintPagesCollage, fileType)) {
                        postponed.Add(hid);
                        log.Warning(String.Format("PrintHelper{1} \"{0}\" postponed due to: PagesCollage\n", hid, suffix));
                        continue;
                    }
                }
                result.Add(hid);
                log.Info(String.Format("PrintHelper{1} \"{0}\" accepted\n", hid, suffix));
            }
            result.AddRange(postponed);
            log.Info("Helpers" + suffix + " chain: ");
            foreach(var i in result) {
                log.Info(String.Format("\"{0}\" ", i));
            }
            log.Info("\n");
            return 0;
        }
        /// <summary>
        /// Asks the helper for its info on the given procedure, checking installed applications.
        /// Returns true only when that call returns rc_Ok and the helper's source file list
        /// contains the type. The casts between FileType and EFileType, and between HelperId and
        /// EHelperID, rely on matching numeric values.
        /// </summary>
        bool HasFeatureForFormat(Utils.HelperId hid, ITaskProc.EProcID pid, Utils.FileType ft) {
            ITaskProc.CHelperInfo hi = new ITaskProc.CHelperInfo {
                procedureID = pid,
                checkInstalledApps = true
            };
            return mw.tpImpl.GetHelperInfo((ITaskProc.EHelperID)hid, ref hi) == ERetCode.rc_Ok && hi.srcFilesList.Contains((ITaskProc.EFileType)ft);
        }
        /// <summary>
        /// Moves each listed id found in hids to the front in the listed order; other ids keep
        /// their relative order, and listed ids not present are skipped. Example: hids [C, A, B]
        /// with order [B, A] becomes [B, A, C]. Only the first occurrence of an id is moved.
        /// </summary>
        void OrderByPriority(List<HelperID> hids, params HelperID[] order) {
            List<HelperID> tmp = new List<HelperID>();
            foreach(var f in order) {
                if(hids.Contains(f)) {
                    tmp.Add(f);
                    hids.Remove(f);
                }
            }
            hids.InsertRange(0, tmp);
        }

        Dictionary<Utils.FileType, List<HelperID>> formatsAndHelpers;
        /// <summary>
        /// Built on first access and cached for the life of the instance, so helpers enabled or
        /// applications installed later are not reflected. Every enabled helper is probed for Print
        /// support on every file type, and a probe that throws skips only that pair. Types with no
        /// supporting helper get no key, which makes GetPrintHelpersForFormat report the format as
        /// unsupported.
        /// </summary>
        internal Dictionary<FileType, List<HelperID>> FormatsAndHelpers {
            get {
                if(formatsAndHelpers == null) {
                    formatsAndHelpers = new Dictionary<FileType, List<HelperID>>();
                    foreach(Utils.FileType ft in Enum.GetValues(typeof(Utils.FileType))) {
                        foreach(CaldaZa.ITaskProc.EHelperID eh in mw.GetEnabledHelperIdList()) {
                            try {
                                if(HasFeatureForFormat((Utils.HelperId)eh, CaldaZa.ITaskProc.EProcID.Print, ft)) {
                                    if(!formatsAndHelpers.ContainsKey(ft)) {
                                        formatsAndHelpers[ft] = new List<HelperID>();
                                    }
                                    formatsAndHelpers[ft].Add((Utils.HelperId)eh);
                                }
                            } catch {
                                //Skip
                            }
                        }
                        // Cnv2Pdf is added after the direct helpers for every non-PDF type the
                        // main window can convert to PDF, so PDF itself never gets it.
                        if(ft != Utils.FileType.Pdf && mw.CanConvert(ft, Utils.FileType.Pdf)) {
                            if(!formatsAndHelpers.ContainsKey(ft)) {
                                formatsAndHelpers[ft] = new List<HelperID>();
                            }
                            formatsAndHelpers[ft].Add(HelperID.Cnv2Pdf);
                        }
                    }
                    //arbitrary chains
                    //special procedure for Convert2Pdf in the PrintFile() procedure
                    foreach(var kvp in formatsAndHelpers) {
                        // A single helper needs no ordering; longer lists get a fixed priority per
                        // type, and helpers not named in that priority keep their probe order
                        // after the named ones.
                        if(kvp.Value.Count > 1) {
                            switch(kvp.Key) {
                            case Utils.FileType.Doc: case Utils.FileType.DocX: case Utils.FileType.Html:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] { 
                                    Utils.HelperId.Word, Utils.HelperId.OpenOffice, Utils.HelperId.Cnv2Pdf/*Must be last*/
                                });
                                break;
                            case Utils.FileType.Xls: case Utils.FileType.XlsX: case Utils.FileType.Csv:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] { 
                                    Utils.HelperId.Excel, Utils.HelperId.Cnv2Pdf, Utils.HelperId.OpenOffice
                                });
                                break;
                            case Utils.FileType.J2k:
                            case Utils.FileType.Svg:
                            case Utils.FileType.Pcl:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.Cnv2Pdf
                                });
                                break;
                            case Utils.FileType.Pdf:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.Acrobat, Utils.HelperId.PatagamesPdfium
                                });
                                break;
                            case Utils.FileType.Xps:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.Word, Utils.HelperId.OpenOffice, Utils.HelperId.PatagamesPdfium, Utils.HelperId.Cnv2Pdf, Utils.HelperId.XPSHelper
                                });
                                break;
                            case Utils.FileType.Odt:
                            case Utils.FileType.Ods:
                            case Utils.FileType.Odp:
                            case Utils.FileType.Odg:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.OpenOffice
                                });
                                break;
                            case Utils.FileType.Rtf:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.OpenOffice, Utils.HelperId.Word
                                });
                                break;
                            case Utils.FileType.Eml:
                            case Utils.FileType.Pst:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.Cnv2Pdf, Utils.HelperId.Outlook
                                });
                                break;
                            case Utils.FileType.Msg:
                                OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                    Utils.HelperId.Cnv2Pdf, Utils.HelperId.Outlook
                                });
                                break;
                            default:
                                //Default algorithm for rasters
                                if(FilesInfo.IsRaster(kvp.Key)) {
                                    OrderByPriority(kvp.Value, new Utils.HelperId[] {
                                        Utils.HelperId.GDIImage, Utils.HelperId.Acrobat, Utils.HelperId.OpenOffice,
                                    });
                                }
                                break;
                            }
                        }
                    }
                }
                return formatsAndHelpers;
            }
        }//FormatsAndHelpers
        /// <summary>
        /// Gathers the external application ids from every helper's Print info, without the
        /// installed-application check and skipping Unknown and any helper that throws. It then
        /// writes the format table as F_&lt;type&gt; lists plus AllPossibleApps into the emptied
        /// ini. Success requires a non-empty FormatsAndHelpers; otherwise the method returns
        /// rc_InternalError and leaves result unchanged.
        /// </summary>
        internal Utils.ERetcode GetPrintFormats(Utils.IniFile ini, ref string result, ref string errorDetails) {
            ERetcode rc;
            HashSet<Utils.AppId> allApps = new HashSet<AppId>();
            ITaskProc.CHelperInfo eai = new ITaskProc.CHelperInfo { procedureID = ITaskProc.EProcID.Print, checkInstalledApps = false };
            foreach(ITaskProc.EHelperID eh in Enum.GetValues(typeof(ITaskProc.EHelperID))) {
                // Unknown is a placeholder helper id and has no helper info.
                if(eh == (ITaskProc.EHelperID)HelperID.Unknown) {//fake value - skip!!
                    continue;
                }
                try {
                    rc = (ERetcode)mw.tpImpl.GetHelperInfo(eh, ref eai);
                    if(rc == ERetcode.rc_Ok) {
                        foreach(AppId ai in eai.externalAppsIDs) {
                            allApps.Add(ai);
                        }
                    }
                } catch {
                    //skip
                }
            }
            // Reading FormatsAndHelpers here builds the cache if no print has run yet.
            rc = !FormatsAndHelpers.IsEmpty() ? ERetcode.rc_Ok : ERetcode.rc_InternalError;
            if(rc == ERetcode.rc_Ok) {
                mw.con.Ok(" Ok \n");
                //write result
                ini.Clear(); //clear all for using
                ini.SetInt("Result", "Retcode", (int)rc);
                foreach(var rv in FormatsAndHelpers) {
                    ini.SetEnumList("Result", "F_" + rv.Key.ToString(), rv.Value);
                }
                if(!allApps.IsNullOrEmpty()) {
                    ini.SetEnumList("Result", "AllPossibleApps", allApps.ToList());
                }
                result = ini.ToString();
            } else {
                mw.con.Error("GetConversionsForFormat: \"" + Func.GetErrorCodeString(rc) + "\"\n");
            }
            DispatcherHelper.DoEvents();
            return rc;
        }
        #region static methods
        /// <summary>
        /// Maps Query keys to print settings, using the default shown for each missing key.
        /// PaperSizeID and ResolutionID use -1 when not set. PrintFile1 later overwrites nScaleMode
        /// per helper, and collage and watermark settings come from their own sections.
        /// </summary>
        internal static ITaskProc.CPrintSettings GetPrintSettingsFromIni(Utils.IniFile ini) {
            var ps = new ITaskProc.CPrintSettings {
                sPrinterName = ini.GetString("Query", "PrinterName", ""),
                nColorMode = (ITaskProc.EPrinterColorMode)ini.GetInt("Query", "ColorMode", (int)ITaskProc.EPrinterColorMode.AsInPrinter),
                bPrintAsImage = ini.GetBool("Query", "PrintAsImage", false),
                bVectorizeText = ini.GetBool("Query", "VectorizeText", false),
                sPageRange = ini.GetString("Query", "PageRange", "all"),
                nPageRangeSelection = (ITaskProc.EPageRangeSelection)ini.GetInt("Query", "PageRangeSelection", (int)ITaskProc.EPageRangeSelection.All),
                nReverseOrder = ini.GetInt("Query", "ReverseOrder", 0),
                nCollate = ini.GetInt("Query", "Collate", 1),
                nCopies = ini.GetInt("Query", "Copies", 1),
                nPageOrientation = (ITaskProc.EPageOrientation)ini.GetInt("Query", "PageOrientation", (int)ITaskProc.EPageOrientation.AsInPrinter),
                nDuplexMode = (ITaskProc.EDuplexMode)ini.GetInt("Query", "DuplexMode", (int)ITaskProc.EDuplexMode.AsInPrinter),
                nPaperSizeID = ini.GetInt("Query", "PaperSizeID", -1),
                nSourceTrayID = ini.GetInt("Query", "SourceTrayID", (int)Utils.SourceTrayId.PageSizeBased),
                nResolutionID = ini.GetInt("Query", "ResolutionID", -1), 
                nAutoRotate = (ITaskProc.EAutoRotation)ini.GetInt("Query", "AutoRotate", (int)ITaskProc.EAutoRotation.FitPageDimensions),
                nHorAlign = (ITaskProc.EHAlign)ini.GetInt("Query", "HorAlign", (int)ITaskProc.EHAlign.Center),
                nVerAlign = (ITaskProc.EVAlign)ini.GetInt("Query", "VerAlign", (int)ITaskProc.EVAlign.Center),
                nScaleMode = (ITaskProc.EScaleMode)ini.GetInt("Query", "ScaleMode", (int)ITaskProc.EScaleMode.AsIs),
                nHorOffset = ini.GetInt("Query", "HorOffset", 0),
                nVerOffset = ini.GetInt("Query", "VerOffset", 0),
                bPrintCutMarks = ini.GetBool("Query", "PrintCutMarks", false),
                bOverprint = ini.GetBool("Query", "Overprint", false),
            };
            {
                // Collage values are copied only when the section is enabled; the frame brush is
                // created from the configured color.
                TaskProcessor.Communicator.Tp_PagesCollage pc = TaskProcessor.Communicator.Tp_PagesCollage.FromIni(ini, "PagesCollage", "");
                if(pc.enabled) {
                    ps.PagesCollage.nHorPagesOnTheSheet = pc.horPagesOnTheSheet;
                    ps.PagesCollage.nVerPagesOnTheSheet = pc.verPagesOnTheSheet;
                    ps.PagesCollage.horSpace = pc.horSpace;
                    ps.PagesCollage.verSpace = pc.verSpace;
                    ps.PagesCollage.bDrawFrameRect = pc.drawFrameRect;
                    ps.PagesCollage.sbFrameRectBrush = new System.Drawing.SolidBrush(Func.ToSystemDrawingColor(pc.frameRectColor));
                    if(pc.printTextWatermark.enabled) {
                        // A collage has its own watermark, copied only when that watermark is
                        // enabled.
                        pc.printTextWatermark.To_CPrintTextWatermark(ps.PagesCollage.printTextWatermark);
                    }
                }
            }
            {
                // This top-level watermark section is the same one whose Enabled key makes
                // GetHelpersForPrint send non-PDF files through Cnv2Pdf.
                TaskProcessor.Communicator.Tp_PrintTextWatermark ptw = TaskProcessor.Communicator.Tp_PrintTextWatermark.FromIni(ini, "PrintTextWatermark", "");
                if(ptw.enabled) {
                    ptw.To_CPrintTextWatermark(ps.printTextWatermark);
                }
            }
            return ps;
        }
        #endregion
    }
}
