using System;
using System.Collections.Generic;
using System.Linq;

using Utils;
using CaldaZa.ITaskProc;
using TaskProcessor;

namespace TaskLauncher
{
    /// <summary>
    /// The calls the wrappers make on the window: extracting the files inside archives and mails,
    /// counting them, reading metadata, and converting (through Cfw).
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Converts [Query] Filepath to [Query] OutFormat in [Query] OutFolder; the output paths
        /// are added to outFiles, the extracted attachments come back in extractedFiles.
        /// </summary>
        internal ERetcode ConvertFile(IniFile q, List<string> outFiles, ref string info, out List<Archive.Entry> extractedFiles)
        {
            extractedFiles = null;
            string filepath = q.GetString(Common.sn_Query, Common.en_Filepath, "");
            if (filepath.IsNullOrEmpty())
                return ERetcode.rc_InvalidParameter;
            return Cfw.Convert(q, filepath, ref info, outFiles, out extractedFiles);
        }

        internal bool CanConvert(FileType src, FileType dst)
        {
            return Cfw.CanConvert(src, dst, out List<List<List<ConvertFileWrapper.Codec>>> chains);
        }

        /// <summary>
        /// Extracts the content of [Query] Filepath into [Query] OutFolder: the entries of an
        /// archive, or the attachments CaldaZa finds in a mail, PDF or mail store (with
        /// ExtractAttachments). ExtractNestedArchives opens the archives found inside in turn.
        /// Other files give rc_UnsupportedFileType.
        /// </summary>
        internal ERetcode ExtractContent(IniFile q, out List<Archive.Entry> files)
        {
            files = new List<Archive.Entry>();
            string filepath = q.GetString(Common.sn_Query, Common.en_Filepath, "");
            return ExtractTo(filepath,
                             q.GetString(Common.sn_Query, Common.en_OutFolder, ""),
                             q.GetStringList(Common.sn_Query, Common.en_SrcPwd),
                             q.GetStringList(Common.sn_Query, Common.en_ExtractIncludeMask),
                             q.GetStringList(Common.sn_Query, Common.en_ExtractExcludeMask),
                             q.GetBool(Common.sn_Query, "ExtractNestedArchives", false),
                             q.GetBool(Common.sn_Query, "ExtractAttachments", true),
                             files);
        }

        /// <summary>
        /// Extracts the content of filepath into a new temp folder, sorted as asked. With
        /// expandSingleFolder a single container found inside is opened in turn, as long as
        /// that leaves one file.
        /// </summary>
        internal ERetcode ExtractContentToTempFolder(string filepath, List<string> srcPwd, out string tempFolder, out List<Archive.Entry> files,
                                                     List<string> includeMasks, List<string> excludeMasks, SortAttachments sort, bool expandSingleFolder)
        {
            tempFolder = Func.GetUniqueFolder(tempFolderPath, "ext", true);
            files = new List<Archive.Entry>();
            ERetcode rc = ExtractTo(filepath, tempFolder, srcPwd, includeMasks, excludeMasks, false, true, files);
            while (rc == ERetcode.rc_Ok && expandSingleFolder && files.Count == 1 && IsContainer(files[0].path)) {
                var inner = new List<Archive.Entry>();
                if (ExtractTo(files[0].path, Func.GetUniqueFolder(tempFolder, "ext", true), srcPwd, includeMasks, excludeMasks, false, true, inner) != ERetcode.rc_Ok || inner.Count == 0)
                    break;
                files = inner;
            }
            if (rc == ERetcode.rc_Ok)
                files = Sort(files, sort);
            return rc;
        }

        /// <summary>The number of files extracting filepath would give, or 0 for a file without content.</summary>
        internal int GetAttachmentsCount(string filepath, IniFile ini)
        {
            FileType ft = GetType(filepath);
            if (FilesInfo.IsArchive(ft)) {
                if (Archive.GetFiles(filepath, out List<Archive.Entry> entries) != ERetcode.rc_Ok)
                    return 0;
                var incl = ini.GetStringList(Common.sn_Query, Common.en_ExtractIncludeMask);
                var excl = ini.GetStringList(Common.sn_Query, Common.en_ExtractExcludeMask);
                return entries.Count(x => Matches(x.path, incl, excl));
            }
            if (!FilesInfo.CanHasAttachments(ft))
                return 0;
            var de = new GetInfo_DataExchange { sFile = filepath, nMode = EGetInfoMode.GetEmbeddedFilesList, jobIniFile = ini };
            de.saPassword.UnionWithCheckNull(ini.GetStringList(Common.sn_Query, Common.en_SrcPwd));
            log.ClearTPLog();
            ERetcode rc = (ERetcode)tpImpl.GetDocInfo(ref de);
            log.AppendTPLog_IfVerbose(rc);
            return rc == ERetcode.rc_Ok ? de.saEmbeddedFilesList.Count : 0;
        }

        /// <summary>CaldaZa reads the metadata of [Query] Filepath.</summary>
        internal ERetcode GetFileMetadata(IniFile q, out List<FileMetadataBase> metadata, ref string errorDetails)
        {
            metadata = null;
            string filepath = q.GetString(Common.sn_Query, Common.en_Filepath, "");
            var de = new GetInfo_DataExchange { sFile = filepath, nMode = EGetInfoMode.GetFileMetadata, jobIniFile = q };
            de.saPassword.UnionWithCheckNull(q.GetStringList(Common.sn_Query, Common.en_SrcPwd));
            log.ClearTPLog();
            ERetcode rc = (ERetcode)tpImpl.GetDocInfo(ref de);
            log.AppendTPLog(rc);
            if (rc == ERetcode.rc_Ok)
                metadata = de.metadataList;
            else
                errorDetails += "Metadata of \"" + filepath + "\": " + Func.GetErrorCodeString(rc) + "\n";
            return rc;
        }

        /// <summary>Writes the metadata loaded for a conversion into the job log.</summary>
        internal ERetcode OnLoadMetadata_Handler(List<FileMetadataBase> metadata, ref string errorDetails)
        {
            foreach (var m in metadata.OfType<FileMetadataMSG>())
                if (m.info != null)
                    foreach (var kv in m.info)
                        log.Details(string.Format("Metadata: {0} = {1}\n", kv.Key, kv.Value));
            return ERetcode.rc_Ok;
        }

        FileType GetType(string filepath)
        {
            fileInfo.GetFileType(filepath, out FileType ft, false);
            return ft;
        }

        bool IsContainer(string filepath)
        {
            FileType ft = GetType(filepath);
            return FilesInfo.IsArchive(ft) || FilesInfo.CanHasAttachments(ft);
        }

        static bool Matches(string path, List<string> includeMasks, List<string> excludeMasks)
        {
            string name = LongPath.GetFileName(path);
            if (!includeMasks.IsNullOrEmpty() && !name.IsMatchTextWithWildCardsList(includeMasks))
                return false;
            return excludeMasks.IsNullOrEmpty() || !name.IsMatchTextWithWildCardsList(excludeMasks);
        }

        ERetcode ExtractTo(string filepath, string outFolder, List<string> srcPwd, List<string> includeMasks, List<string> excludeMasks,
                           bool nestedArchives, bool attachments, List<Archive.Entry> files)
        {
            FileType ft = GetType(filepath);
            ERetcode rc;
            Func.CreateFolder(outFolder);
            if (FilesInfo.IsArchive(ft)) {
                rc = Archive.GetFiles(filepath, out List<Archive.Entry> entries);
                if (rc != ERetcode.rc_Ok)
                    return rc;
                foreach (var e in entries.Where(x => Matches(x.path, includeMasks, excludeMasks))) {
                    rc = Archive.ExtractFileTo(filepath, e.path, outFolder, out string outPath, srcPwd);
                    if (rc != ERetcode.rc_Ok)
                        return rc;
                    files.Add(new Archive.Entry { path = outPath, archive = filepath, size = e.size, lastModifiedTime = e.lastModifiedTime });
                }
            }
            else if (attachments && TaskProcSettings.TryGetExtractHelper(ft, out EHelperID helper)) {
                // The helper of the file's type; all files when no include mask is given; the
                // extracted files keep their own names.
                var de = new Extract_DataExchange { sFile = filepath, sOutFolder = outFolder, helperID = helper };
                de.saPassword.UnionWithCheckNull(srcPwd);
                de.saAttachmentFilesIncludeMasks.UnionWithCheckNull(includeMasks.IsNullOrEmpty() ? new List<string> { "*" } : includeMasks);
                de.saAttachmentFilesExcludeMasks.UnionWithCheckNull(excludeMasks);
                de.mw.srcFilepath = filepath;
                de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}";
                log.ClearTPLog();
                rc = (ERetcode)tpImpl.ExtractEmbeddedFiles(ref de);
                log.AppendTPLog(rc);
                if (rc != ERetcode.rc_Ok)
                    return rc;
                foreach (CFileData fd in de.saExtractedFilesList)
                    files.Add(new Archive.Entry {
                        path = fd.m_sFileName, archive = filepath, size = fd.m_nFileSize, lastModifiedTime = fd.m_dtModified,
                        mailDeliveryTime = fd.m_dtDelivered == default(DateTime) ? (DateTime?)null : fd.m_dtDelivered
                    });
            }
            else
                return ERetcode.rc_UnsupportedFileType;

            if (nestedArchives) {
                foreach (var e in files.Where(x => FilesInfo.IsArchive(GetType(x.path))).ToList()) {
                    var inner = new List<Archive.Entry>();
                    string folder = LongPath.Combine(outFolder, LongPath.GetFileNameWithoutExtension(e.path)).MakeFilenameUnique();
                    if (ExtractTo(e.path, folder, srcPwd, includeMasks, excludeMasks, true, attachments, inner) == ERetcode.rc_Ok) {
                        files.Remove(e);
                        files.AddRange(inner);
                    }
                }
            }
            return ERetcode.rc_Ok;
        }

        /// <summary>SortAttachments: the absolute value is the key, a negative value sorts descending.</summary>
        static List<Archive.Entry> Sort(List<Archive.Entry> files, SortAttachments sort)
        {
            Func<Archive.Entry, IComparable> key;
            switch ((SortAttachments)Math.Abs((int)sort)) {
                case SortAttachments.Name: key = x => LongPath.GetFileName(x.path); break;
                case SortAttachments.Type: key = x => Path2.GetExtLower(x.path) ?? ""; break;
                case SortAttachments.Size: key = x => x.size; break;
                case SortAttachments.Date: key = x => x.lastModifiedTime ?? DateTime.MinValue; break;
                default: return files;
            }
            return ((int)sort < 0 ? files.OrderByDescending(key) : files.OrderBy(key)).ToList();
        }
    }
}
