/*
 * Builds one print job out of one or more input files and hands it to the Printer. AddFile
 * converts each input to PDF in a temp folder owned by this job. It records every resulting PDF,
 * and any cover page made for it, as a section FILE_0, FILE_1 and so on in jobIni, with jobIndex
 * as the next free number. Print then passes that INI to Printer.PrintFileList, and Cleanup
 * deletes the temp folder. Both AddFile and Print change settings on the shared Printer and set
 * them back before they return.
 */
using System;
using System.Collections.Generic;
using System.Text;

using Utils;

namespace TaskProcessor.Communicator
{
    public partial class SinglePrintJob
    {
        /// <summary>
        /// Job description sent to the printer: one FILE_n section per printed file, plus job-wide
        /// keys in MAIL_INFO_SECTION.
        /// </summary>
        IniFile jobIni;
        readonly string tempFolderPath;
        /// <summary>
        /// Number of the next FILE_n section, which is also the count of sections written so far.
        /// AddFile and AddCoverPage both advance it.
        /// </summary>
        int jobIndex;
        Printer tp;

        public SinglePrintJob(Printer tpp)
        {
            tp = tpp;
            // Every job gets its own folder under the printer's temp folder, so converted files
            // from different jobs do not mix.
            tempFolderPath = Utils.Func.GetUniqueFolder(tpp.TempFolderPath, SINGLE_JOB_FOLDER_PREFIX, true);
            jobIni = new IniFile();
            jobIndex = 0;
        }

        public void Cleanup()
        {
            Func.DeleteFolder(tempFolderPath);
        }

        public ERetcode AddFile(string filepath, string archive, string htmlTemplate, IniFile separateSettings)
        {
            ERetcode rc = ERetcode.rc_UndefinedError;
            // convertAttachments is Printer state, so it is saved here and restored right after
            // the conversion, before any return below.
            TreatAttachments saveTreatMode = tp.convertAttachments;
            if (tp.tpData.printAttachments == PrintAttachments.Ignore)
            {
                tp.convertAttachments = TreatAttachments.Ignore;
            }
            else
            {
                tp.convertAttachments = TreatAttachments.Separate;
            }

            IniFile options = new IniFile();
            // Tells the converter to keep PDF input unchanged. The optional password for the
            // source file is passed along with it.
            options.SetBool(MAIL_INFO_SECTION, LEAVE_PDF_AS_IS, true);
            string pwd = separateSettings?.GetString(MAIL_INFO_SECTION, PDF_PASSWORD);
            if (pwd != null)
            {
                options.SetString(MAIL_INFO_SECTION, PDF_PASSWORD, pwd);
            }
            FileType outputType;
            IniFile resultOptions;

            outputType = FileType.Pdf;
            rc = tp.ConvertFile(filepath, archive, tempFolderPath, outputType, out resultOptions, options);

            tp.convertAttachments = saveTreatMode;
            if (rc == ERetcode.rc_Ok)
            {
                // The conversion may produce several PDFs, one for the document and one for each
                // attachment.
                var convertedFilesList = resultOptions.GetStringEntriesList(Printer.PRINT_CONDUCTOR_SECTION, RESULT_FILES);
                if (convertedFilesList.IsNullOrEmpty())
                {
                    return ERetcode.rc_FileListIsEmpty;
                }
                var sourceFilesList = resultOptions.GetStringEntriesList(Printer.PRINT_CONDUCTOR_SECTION, SOURCE_FILES);
                int mainFileIndex = 0;
                // The entry at index 0 is taken as the main document. Swapping the first and last
                // entries puts attachments first, and the main file moves to the last index:
                // [main, a1, a2] becomes [a2, a1, main].
                if (tp.tpData.printAttachments == PrintAttachments.BeforeMainDocument && convertedFilesList.Count > 1)
                {
                    Func.Swap(convertedFilesList, 0, mainFileIndex = convertedFilesList.Count - 1);
                }

                for (int fileIndex = 0; fileIndex < convertedFilesList.Count; fileIndex++)
                {
                    var convertedFile = convertedFilesList[fileIndex];
                    if (tp.PrintCoverPage)
                    {
                        // The cover page takes its own FILE_n section just before the document's
                        // section.
                        rc = AddCoverPage(convertedFile, htmlTemplate, separateSettings);
                        if (rc != ERetcode.rc_Ok)
                        {
                            return rc;
                        }
                    }
                    string section = $"FILE_{jobIndex++}";

                    jobIni.SetString(section, FILE_NAME, convertedFile);
                    if (mainFileIndex == fileIndex)
                    {
                        // The main file is labelled with the name of the file the caller passed
                        // in. Attachments are matched by base name, ignoring case, against the
                        // converter's SOURCE_FILES list.
                        jobIni.SetString(section, SOURCE_FILE_NAME, LongPath.GetFileName(filepath));
                    }
                    else
                    {
                        var convertedName = LongPath.GetFileNameWithoutExtension(convertedFile);
                        string sourceFile = sourceFilesList?.Find(x => LongPath.GetFileNameWithoutExtension(x).Equals(convertedName, StringComparison.InvariantCultureIgnoreCase));
                        if (!sourceFile.IsNullOrEmpty())
                        {
                            jobIni.SetString(section, SOURCE_FILE_NAME, LongPath.GetFileName(sourceFile));
                        }
                    }
                    if (separateSettings != null)
                    {
                        // The password is dropped before the per-file settings are merged.
                        // MAIL_INFO_SECTION is renamed so its keys, such as COPIES_PER_DOC, belong
                        // to this file's section.
                        separateSettings.RemoveEntry(MAIL_INFO_SECTION, PDF_PASSWORD);
                        separateSettings.RenameSection(MAIL_INFO_SECTION, section);
                        jobIni.Add(separateSettings, true);
                    }
                    // Collated by set, the run's copies are whole sets (Print), so a document
                    // stands once in the set unless it has copies of its own.
                    var copiesPerDoc = jobIni.GetInt(section, COPIES_PER_DOC, tp.tpData.collationMode == CollationMode.BySetOfDocuments ? 1 : tp.tpData.numCopies);
                    // For a cover before every copy, the document is set to print once, and the
                    // cover-plus-document pair is repeated instead.
                    if (tp.PrintCoverPage && copiesPerDoc > 1 && tp.tpData.coverPageMode == CoverPageMode.CoverForEachCopy)
                    {
                        jobIni.SetInt(section, COPIES_PER_DOC, 1);
                        // This condition requires a cover page, which was written just before the
                        // document, so the cover's section is jobIndex - 2.
                        string cur_section = $"FILE_{jobIndex - 2}";
                        // Example: with copiesPerDoc 3, cover FILE_0 and document FILE_1, the loop
                        // adds FILE_2 and FILE_4 as covers and FILE_3 and FILE_5 as documents.
                        // jobIndex ends at 6, and each clone carries COPIES_PER_DOC 1.
                        for (var copiesAdded = 0; copiesAdded < copiesPerDoc - 1; copiesAdded++)
                        {
                            var newSectionCover = jobIni.Clone(cur_section);
                            newSectionCover.RenameSection(cur_section, $"FILE_{jobIndex++}");
                            jobIni.Add(newSectionCover, true);
                            var newSection = jobIni.Clone(section);
                            newSection.RenameSection(section, $"FILE_{jobIndex++}");
                            jobIni.Add(newSection, true);
                        }
                    }
                }
            }
            return rc;
        }

        ERetcode AddCoverPage(string convertedFile, string htmlTemplate, IniFile separateSettings)
        {
            string tmpHtml = null;
            ERetcode rc = ERetcode.rc_UndefinedError;
            try
            {
                // The HTML goes into the printer's temp folder under the converted file's base
                // name. The finally block deletes it whether or not the conversion succeeds.
                tmpHtml = LongPath.Combine(tp.TempFolderPath, LongPath.GetFileNameWithoutExtension(convertedFile) + ".html");
                MacrosWrapper macrosWrapper = new MacrosWrapper { srcFilepath = convertedFile };
                if (separateSettings != null)
                {
                    // Without per-file settings, the macros use their default text and copy count.
                    macrosWrapper.customText = separateSettings.GetString(MAIL_INFO_SECTION, CUSTOM_TEXT, "");
                    macrosWrapper.copies = separateSettings.GetInt(MAIL_INFO_SECTION, COPIES_PER_DOC, 1);
                }

                var newContents = macrosWrapper.Expand(htmlTemplate);
                LongFile.WriteAllText(tmpHtml, newContents, Encoding.UTF8);

                IniFile converterOptions = new IniFile();
                // Margins are stored in inches and converted to centimetres (1 in = 2.54 cm):
                // inchX sets the left, right and top margins, and inchY sets the bottom.
                converterOptions.SetFloat(MAIL_INFO_SECTION, MARGINS_IN_CM_LRT, tp.tpData.coverPageMargins.inchX * 2.54m);
                converterOptions.SetFloat(MAIL_INFO_SECTION, MARGINS_IN_CM_B, tp.tpData.coverPageMargins.inchY * 2.54m);

                rc = tp.ConvertFile(tmpHtml, null, tempFolderPath, FileType.Pdf, out IniFile resultOptions, converterOptions);
                if (rc == ERetcode.rc_Ok)
                {
                    var section = $"FILE_{jobIndex++}";
                    jobIni.SetString(section, FILE_NAME, resultOptions.GetString(Printer.PRINT_CONDUCTOR_SECTION, RESULT_FILE, ""));
                    jobIni.SetString(section, SOURCE_FILE_NAME, LongPath.GetFileName(tmpHtml));
                    // The cover PDF is a temporary file, so it is marked for deletion once it has
                    // been printed.
                    jobIni.SetBool(section, DELETE_AFTER_PRINT, true);
                    return ERetcode.rc_Ok;
                }
            }
            catch
            {
                // ignore any exceptions
            }
            finally
            {
                Func.DeleteFile(tmpHtml);
            }
            // Reached on a failed conversion, or on an exception, which leaves rc at
            // rc_UndefinedError.
            return rc;
        }

        public ERetcode Print(List<System.Tuple<string, FileType, int>> printedFiles, List<System.Tuple<string, ERetcode>> failedFiles, ref bool startPrintSession)
        {
            // Records how many FILE_n sections the job has.
            jobIni.SetInt(MAIL_INFO_SECTION, START_JOB_UID, jobIndex);
            if (startPrintSession)
            {
                jobIni.SetBool(MAIL_INFO_SECTION, IGNORE_LAST_JOB_UID, true);
                // The flag is passed by reference, so only the first job of a session gets
                // IGNORE_LAST_JOB_UID.
                startPrintSession = false;
            }
            var pfp = new Printer.PrintFileParam { additionalIni = jobIni };
            ERetcode rc = ERetcode.rc_UndefinedError;
            // Collating by set prints the whole list once per copy, with numCopies set to 1
            // meanwhile. Example: numCopies 3 means passes 0 and 1 use keepFiles and pass 2 uses
            // jobIni.
            if (tp.tpData.collationMode == CollationMode.BySetOfDocuments && tp.tpData.numCopies > 1)
            {
                int saveNumCopies = tp.tpData.numCopies;
                tp.tpData.numCopies = 1;
                // The task process deletes a file marked DELETE_AFTER_PRINT once printed, so the
                // cover pages are so marked only in the last set.
                var keepFiles = jobIni.Clone();
                for (int k = 0; k < jobIndex; k++)
                    keepFiles.RemoveEntry($"FILE_{k}", DELETE_AFTER_PRINT);
                for (int i = 0; i < saveNumCopies; i++)
                {
                    rc = tp.PrintFileList(i < saveNumCopies - 1 ? keepFiles : jobIni, printedFiles, failedFiles);
                    if (rc != ERetcode.rc_Ok)
                    {
                        // The first failed pass stops the remaining sets. numCopies is still
                        // restored after the loop.
                        break;
                    }
                }
                tp.tpData.numCopies = saveNumCopies;
            }
            else
            {
                rc = tp.PrintFileList(jobIni, printedFiles, failedFiles);
            }
            return rc;
        }
    }
}
