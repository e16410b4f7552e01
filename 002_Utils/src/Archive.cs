/*
 * Lists and extracts archive entries through SharpCompress and reports the outcome as an ERetcode
 * instead of throwing, with exceptions mapped by Exception2Retcode. Listing can go into nested
 * archives: GetFilesRecursive extracts each inner archive to a temporary folder, lists it, records
 * the chain of containing archives in Entry.archive, and deletes the folder again. Extraction by
 * mask streams every matching entry to disk, descends into extracted archives with the same
 * parameters, and lets an optional callback decide which files are kept in the result. Where a
 * password list is given, each password is tried in order until one succeeds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SharpCompress.Common;
using SharpCompress.Readers;
using SharpCompress.Archives;
using SharpCompress.Archives.Zip;


namespace Utils
{
  public static class Archive
  {
    /// <summary>
    /// One file found in an archive: path is the entry key when listing, or the written file path
    /// after extraction by mask.
    /// </summary>
    public class Entry
    {
      public string path;
      /// <summary>
      /// Empty for entries of the archive that was opened; otherwise the chain of archives that
      /// hold the entry.
      /// </summary>
      public string archive;
      public long size;
      /// <summary>
      /// Set to DateTime.MinValue, not null, when the archive stores no time.
      /// </summary>
      public DateTime? lastModifiedTime;
      public List<Entry> extra;
      public DateTime? mailDeliveryTime;
    }

    public static ERetcode GetFiles (string arcFilepath, out List<Entry> result)
    {
      result = new List<Entry> ();
      IArchive archive = null;
      try {
        // LookForHeader lets the reader search for the archive signature, and zip names are
        // decoded with code page 866 whatever flags the archive carries.
        var readerOptions = new ReaderOptions { LookForHeader = true };
        if( arcFilepath.ToLowerInvariant ().EndsWith (".zip")) readerOptions.ArchiveEncoding = new ArchiveEncoding { Forced = Encoding.GetEncoding (866) };
        archive = ArchiveFactory.Open (arcFilepath, readerOptions);
        foreach (var entry in archive.Entries.Where (e => !e.IsDirectory)) {
          result.Add (new Entry { path = entry.Key, size = entry.Size, lastModifiedTime = entry.LastModifiedTime ?? DateTime.MinValue });
        }
      } catch (Exception e) {
        return Exception2Retcode (e);
      } finally {
        if (archive != null) archive.Dispose();
      }
      // An archive holding only directories, or nothing, gives rc_FileNotFound even though it
      // opened.
      return result.IsNullOrEmpty () ? ERetcode.rc_FileNotFound : ERetcode.rc_Ok;;
    }

    // [!] Рекурсивная функция (читает вложения и из вложенных архивов) для поддержки вложенных архивов
    public static ERetcode GetFiles (string p_arcFilepath, out List<Entry> p_result, string p_tempFolderPath, List<string> p_srcPwd = null)
    {
      // Example: a.zip holds b.zip, which holds c.rar with x.txt; the recursion sets x.txt's
      // archive to "b.zip\c.rar", and the join below makes it "a.zip*b.zip\c.rar", while entries
      // directly in a.zip get "a.zip".
      var rc = GetFilesRecursive (p_arcFilepath, out p_result, p_tempFolderPath, p_srcPwd);
      if (rc == ERetcode.rc_Ok) {
        p_result.ForEach (delegate(Entry e) { e.archive = e.archive.IsNullOrEmpty () ? p_arcFilepath : p_arcFilepath + "*" + e.archive; });   // Тупо выполняем join, но только обрабатывая null/empty
      }
      return rc;
    }

    public static ERetcode ExtractFileToTemp (string arcFilepath, string file, string tempFolderPath, out string resultFilepath, List<string> srcPwd = null)
    {
      // Filter escapes
      if (tempFolderPath.StartsWith ("%temp%")) tempFolderPath = tempFolderPath.Replace ("%temp%", LongPath.GetTempPath ());
      // Each extraction gets its own folder, so GetFilesRecursive can delete the whole folder once
      // it has listed the file.
      var path = Func.GetUniqueFolder (tempFolderPath, "a2f", true);  // Папка файла внутри tempFolder
      return ExtractFileTo (arcFilepath, file, path, out resultFilepath, srcPwd);
    }

    public static ERetcode ExtractFileTo (string arcFilepath, string file, string outFolder, out string resultFilepath, List<string> srcPwd = null)
    {
      resultFilepath = "";
      var rc = ERetcode.rc_UndefinedError;

      // With no passwords one attempt is made with an empty password; otherwise the result of the
      // first success, or of the last failure, is returned.
      if (srcPwd.IsNullOrEmpty ()) {
        rc = ExtractFileTo (arcFilepath, file, outFolder, out resultFilepath, "");
      } else {
        foreach (var p in srcPwd) {
          rc = ExtractFileTo (arcFilepath, file, outFolder, out resultFilepath, p);
          if (rc == ERetcode.rc_Ok) break;
        }
      }
      return rc;
    }

    static ERetcode ExtractFileTo (string arcFilepath, string file, string outFolder, out string resultFilepath, string password)
    {
      resultFilepath = "";
      IArchive archive = null;
      try {
        var readerOptions = new ReaderOptions { Password = password, LookForHeader = true };
        if (arcFilepath.ToLowerInvariant ().EndsWith (".zip")) readerOptions.ArchiveEncoding = new ArchiveEncoding { Forced = Encoding.GetEncoding (866) };
        archive = ArchiveFactory.Open (arcFilepath, readerOptions);
        file = file.ToUpperInvariant();
        // Keys are compared case-insensitively, and only the first matching file entry is written.
        var entry = archive.Entries.FirstOrDefault (e => !e.IsDirectory && file == e.Key.ToUpperInvariant());

        if (entry != null) {
          // Only the file name of the entry is kept, so folders inside the archive are not
          // recreated.
          resultFilepath = Func.AppendTrailingSlash (outFolder) + LongPath.GetFileName (entry.Key);
          // Paths shorter than 260 characters use the library writer; longer ones are written
          // through a LongFile stream.
          if (resultFilepath.Length < 260) {
            entry.WriteToFile (resultFilepath, new ExtractionOptions { ExtractFullPath = false, Overwrite = true });
          } else {
            using (var fs = LongFile.Open (resultFilepath, FileMode.Create, FileAccess.Write, FileShare.None)) {
              entry.WriteTo (fs);
            }
          }
        }
      } catch (Exception e) {
        return Exception2Retcode (e);
      } finally {
        if (archive != null) archive.Dispose();
      }
      return resultFilepath.IsNullOrEmpty () ? ERetcode.rc_FileNotFound : ERetcode.rc_Ok;;
    }

    public delegate ERetcode OnExtractFile (Entry file, ExtractFilesParam param, out bool addToResultList);

    public static ERetcode ExtractFilesByMaskTo (string arcFilepath, string outFolder, out List<Entry> resultFiles, ExtractFilesParam param)
    {
      resultFiles = new List<Entry>();
      var rc = _ExtractFilesByMaskTo1 (arcFilepath, outFolder, resultFiles, param);
      // A run that succeeds but keeps no files becomes rc_FilesNotFound.
      if (rc == ERetcode.rc_Ok) return resultFiles.IsNullOrEmpty () ? ERetcode.rc_FilesNotFound : ERetcode.rc_Ok;
      return rc;
    }

    static ERetcode _ExtractFilesByMaskTo1 (string arcFilepath, string outFolder, List<Entry> resultFiles, ExtractFilesParam param)
    {
      var rc = ERetcode.rc_UndefinedError;

      if (param.srcPwd.IsNullOrEmpty ()) {
        rc = _ExtractFilesByMaskTo2 (arcFilepath, outFolder, resultFiles, param, "");
      } else {
        foreach (var p in param.srcPwd) {
          // Files added by a failed password attempt are removed from resultFiles before the next
          // attempt adds its own.
          var countBefore = resultFiles.Count;
          rc = _ExtractFilesByMaskTo2 (arcFilepath, outFolder, resultFiles, param, p);
          if (rc == ERetcode.rc_Ok) break;
          resultFiles.RemoveRange (countBefore, resultFiles.Count - countBefore);
        }
      }
      return rc;
    }

    static ERetcode _ExtractFilesByMaskTo2 (string arcFilepath, string outFolder, List<Entry> resultFiles, ExtractFilesParam param, string password)
    {
      IArchive archive = null;
      IReader reader = null;
      var rc = ERetcode.rc_Ok;
      try {
        var readerOptions = new ReaderOptions { Password = password, LookForHeader = true };
        if (arcFilepath.ToLowerInvariant ().EndsWith (".zip")) readerOptions.ArchiveEncoding = new ArchiveEncoding { Forced = Encoding.GetEncoding (866) };
        archive = ArchiveFactory.Open (arcFilepath, readerOptions);
        // ExtractAllEntries reads entries in archive order as one forward pass, so each entry is
        // written while the reader is on it.
        reader = archive.ExtractAllEntries ();
        while (reader.MoveToNextEntry()) {
          // An entry is written only if its key stays under outFolder and its file name matches an
          // include mask and no exclude mask.
          if (!reader.Entry.IsDirectory && IsRelativeEntryKey(reader.Entry.Key) && Func.IsMatchTextWithWildCardsList(LongPath.GetFileName(reader.Entry.Key), param.extractIncludeMask, false) && !Func.IsMatchTextWithWildCardsList(LongPath.GetFileName(reader.Entry.Key), param.extractExcludeMask, false)) {
            var outFile = Func.AppendTrailingSlash(outFolder) + reader.Entry.Key;
            // Returning from inside the try still runs the finally, which disposes the archive and
            // reader.
            if (!Func.CreateFolder(LongPath.GetDirectoryName(outFile))) return ERetcode.rc_CantCreateOutputFolder;

            using (var fs = LongFile.Create(outFile)) {
              reader.WriteEntryTo (fs);
            }

            // An extracted archive is unpacked into its own folder with the same param and
            // passwords, then deleted, so it never appears in resultFiles itself.
            if (param.extractNestedArchives && IsArchivePath(outFile)) {
              rc = _ExtractFilesByMaskTo1(outFile, LongPath.GetDirectoryName(outFile), resultFiles, param);
              if (rc != ERetcode.rc_Ok) return rc;
              Func.DeleteFile(outFile);     // Приложения-архивы всегда удаляются.
            } else {
              var r = new Entry { path = outFile, size = reader.Entry.Size, lastModifiedTime = reader.Entry.LastModifiedTime ?? DateTime.MinValue };
              if (param.OnExtractFile == null) {
                resultFiles.Add (r);
              } else {
                bool addToResultList;
                // The callback sees each file after it is written and decides whether it enters
                // resultFiles; any non-Ok code stops the whole extraction.
                rc = param.OnExtractFile (r, param, out addToResultList);    // Дай пользователю возможность обработать некоторые файлы перед тем как мы добавим их в conresultFiles или удалим!
                if (rc != ERetcode.rc_Ok) return rc;
                if (addToResultList) resultFiles.Add (r);
              }
            }
          }
        }

      } catch (Exception e) {
        return Exception2Retcode (e);
      } finally {
        if (archive != null) archive.Dispose ();
        if (reader != null) reader.Dispose ();
      }
      return rc;
    }

    // Entry key stays below the output folder: not rooted, no drive/stream colon, no ".." segments
    private static bool IsRelativeEntryKey (string key)
    {
      // Example: "a/../b" has the segment ".." (length 2, empty once spaces and dots are trimmed)
      // and is rejected; "./b" passes because "." has length 1.
      if (key.IsNullOrEmpty ()) return false;
      if (key[0] == '/' || key[0] == '\\' || key.IndexOf (':') >= 0) return false;
      return !key.Split ('/', '\\').Any (s => s.TrimEnd (' ').Length >= 2 && s.TrimEnd (' ', '.').Length == 0);
    }

    static ERetcode Exception2Retcode (Exception e)
    {
      // The first matching type wins, so derived types land on their base's code, for example
      // ArgumentNullException as rc_InvalidParameter; any other exception becomes
      // rc_BadDocumentFile.
      if (e is CryptographicException) return ERetcode.rc_IncorrectPassword;
      if (e is FileNotFoundException)  return ERetcode.rc_FileNotFound ;
      if (e is InvalidOperationException) return ERetcode.rc_InvalidOperation;
      if (e is ArgumentException) return ERetcode.rc_InvalidParameter;
      if (e is InvalidFormatException) return ERetcode.rc_FileFormatNotSupported;
      if (e is OutOfMemoryException)  return ERetcode.rc_OutOfMemory;

      return ERetcode.rc_BadDocumentFile;
    }

    public static bool IsArchivePath (string path)
    {
      return IsArchiveExt (LongPath.GetExtension (path));
    }

    public static bool IsArchiveExt (string ext)
    {
      // Accepts the extension with or without a dot, in any case: ".ZIP" gives "zip" and true,
      // while ".gz" gives false, since only these five spellings match.
      if (ext.IsNullOrEmpty()) return false;
      if (ext[0] == '.') ext = ext.Substring(1);
      var extL = ext.ToLowerInvariant ();
      if (extL == "zip" || extL == "rar" || extL == "7z" || extL == "tar" || extL == "gzip")   return true;
      return false;
    }

    internal static ERetcode GetFilesRecursive (string arcFilepath, out List<Entry> result, string tempFolderPath, List<string> srcPwd)
    {
      // Calls the single-level GetFiles, so the "*" join of the public overload happens only once,
      // at the outermost level.
      var rc = GetFiles (arcFilepath, out result);
      if (rc != ERetcode.rc_Ok)  return rc;

      var extraList = new List<Utils.Archive.Entry> ();
      // Inner entries are collected apart and appended after every entry of this level, so the
      // loop never sees them; the inner archive's own entry stays in the list.
      foreach (var f in result) {
        if (IsArchivePath (f.path)) {
          if (tempFolderPath.IsNullOrEmpty ()) tempFolderPath = "%temp%";
          string resultFilepath;
          rc = ExtractFileToTemp (arcFilepath, f.path, tempFolderPath, out resultFilepath, srcPwd);
          if (rc == ERetcode.rc_Ok) {
            List<Entry> r;
            rc = GetFilesRecursive (resultFilepath, out r, tempFolderPath, srcPwd);
            if (rc == ERetcode.rc_Ok) {
              foreach (var x in r) {
                // The inner archive's key goes in front, joined with a backslash, so the chain
                // reads from outermost to innermost.
                x.archive = f.path + (string.IsNullOrEmpty(x.archive) ? "" : "\\" + x.archive);
                extraList.Add (x);
              }
            }
          }
          // The temporary folder of this inner archive is removed whether or not listing it
          // succeeded.
          Func.DeleteFolder(LongPath.GetDirectoryName(resultFilepath));
        }
      }
      result.AddRange (extraList);
      // An inner archive that can't be extracted or listed only adds no entries; the call still
      // returns rc_Ok.
      return ERetcode.rc_Ok;
    }

    public class ExtractFilesParam
    {
      /// <summary>
      /// The default "*.*" include mask and a null exclude mask are what param starts with before a
      /// caller sets them.
      /// </summary>
      public List<string> extractIncludeMask = new List<string>() { "*.*" };
      public List<string> extractExcludeMask   ;
      public bool extractNestedArchives      = true;
      public bool ignoreAnyError             = false;
      public bool putMainDocFilenameBeforeItsAttachmentsInList            = true;   // WARNING!!! Чтобы не сломать процессинг в старых решениях - задавай false

      /// <summary>
      /// Tried in list order, also for nested archives; null or empty means one attempt with an
      /// empty password.
      /// </summary>
      public List<string>  srcPwd;
      public OnExtractFile OnExtractFile;
      public object extraParam;
    }

    class FilenameLikeExplorerCompare : IComparer<string>
    {
      public int Compare(string a, string b)
      {
        // Compares the way StrCmpLogicalW does, with digit runs taken as numbers, so "file2" sorts
        // before "file10".
        return NativeMethods.StrCmpLogicalW(a, b);
      }
    }

    /// <summary>
    /// Each known value returns a new sorted list, and OrderBy keeps equal items in their previous
    /// order; any other value returns the same list unchanged.
    /// </summary>
    public static List<Entry> SortBy (this List<Entry> list, SortAttachments sa)
    {
      switch (sa)
      {
      case SortAttachments.Name:           list = list.OrderBy(x => LongPath.GetFileName(x.path), new FilenameLikeExplorerCompare()).ToList(); break;
      case SortAttachments.Type:           list = list.OrderBy(x => LongPath.GetExtension(x.path)                                   ).ToList(); break;
      case SortAttachments.Size:           list = list.OrderBy(x => x.size                                                          ).ToList(); break;
      case SortAttachments.Date:           list = list.OrderBy(x => x.lastModifiedTime                                              ).ToList(); break;
      case SortAttachments.NameDescending: list = list.OrderByDescending(x => LongPath.GetFileName(x.path), new FilenameLikeExplorerCompare()).ToList(); break;
      case SortAttachments.TypeDescending: list = list.OrderByDescending(x => LongPath.GetExtension(x.path)).ToList(); break;
      case SortAttachments.SizeDescending: list = list.OrderByDescending(x => x.size).ToList(); break;
      case SortAttachments.DateDescending: list = list.OrderByDescending(x => x.lastModifiedTime).ToList(); break;
      }
      return list;
    }

  }
}
