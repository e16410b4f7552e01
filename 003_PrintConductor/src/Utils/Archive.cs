/*
 * Lists and extracts the contents of archive files through SharpCompress and reports results as
 * ERetcode values rather than exceptions. GetFiles lists entries, and its overload with a temp
 * folder also recurses into nested archives, each extracted one at a time with ExtractFileToTemp,
 * and records which archive chain each entry came from. ExtractFilesByMaskTo writes entries
 * matching wildcard masks to a folder and can unpack nested archives in place. Each
 * password-taking entry point tries the passwords in list order until one call returns zero, and
 * every library exception is mapped by GetErrCodeFromException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;

namespace Utils
{
	public static class Archive
	{
		/// <summary>
		/// One listed or extracted file; lastModifiedTime is set to DateTime.MinValue when the
		/// archive stores no time.
		/// </summary>
		public class Entry
		{
			public string path;
			/// <summary>
			/// Chain of archives holding the entry, filled only by the temp-folder GetFiles
			/// overload, e.g. "C:\a.zip" for a top-level entry or "C:\a.zip" + dirSep + "in.zip"
			/// for one inside a nested archive.
			/// </summary>
			public string archive;
			public long size;
			public DateTime? lastModifiedTime;

			//Extra info:
			public List<Entry> extra;
			public DateTime? mailDeliveryTime;
		}

		/// <summary>
		/// A non-zero return aborts the whole extraction with that code; addToResultList decides
		/// whether the entry is kept in the result list.
		/// </summary>
		public delegate ERetcode OnExtractFile(Entry file, ExtractFilesParam param, out bool addToResultList);

		public class ExtractFilesParam
		{
			public List<string> extractIncludeMask;
			/// <summary>
			/// Null means nothing is excluded; both masks are matched against the entry's file name
			/// only, not its folder part.
			/// </summary>
			public List<string> extractExcludeMask;
			public bool extractNestedArchives;
			public bool ignoreAnyError;
			public List<string> srcPwd;
			public OnExtractFile OnExtractFile;

			public object extraParam;
			public bool putMainDocFilenameBeforeItsAttachmentsInList;
			
			/// <summary>
			/// Defaults include every file and unpack nested archives; the exclude mask stays null.
			/// </summary>
			public ExtractFilesParam()
			{
				extractIncludeMask = new List<string>() { "*.*" };
				extractNestedArchives = true;
				putMainDocFilenameBeforeItsAttachmentsInList = true;
			}
		}

		/// <summary>
		/// Lists only non-directory entries with their stored keys; archive is left null here. An
		/// empty archive gives rc_FileNotFound even though opening succeeded.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static ERetcode GetFiles(/*in*/ string arcFilepath, /*out*/ out List<Entry> result)
		{
			result = new List<Entry>();
			SharpCompress.Archives.IArchive archive = null;
			try
			{
				var archiveReaderOpt = new SharpCompress.Readers.ReaderOptions { LookForHeader = true };
				// For .rar files entry names are decoded with the forced code page 866 instead of
				// the encoding the reader would pick.
				if (arcFilepath.ToLowerInvariant().EndsWith(ExtsContainer.dot_rar))
				{
					archiveReaderOpt.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding()
					{
						Forced = Encoding.GetEncoding(866),
					};
				}
				archive = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, archiveReaderOpt);

				archive.Entries.Where(e => !e.IsDirectory).ToList().ForEach(e => 
					result.Add(new Entry 
						{ 
							path = e.Key, 
							size = e.Size,
							lastModifiedTime =  e.LastModifiedTime ?? DateTime.MinValue
						}
				));
			}
			catch (Exception ex)
			{
				return GetErrCodeFromException(ex);
			}
			finally{ if (archive != null) archive.Dispose(); }

			if (result.IsNullOrEmpty()) 
				return ERetcode.rc_FileNotFound;
			return ERetcode.rc_Ok;
		}

		/// <summary>
		/// Entries from GetFilesImpl carry archive paths relative to the top archive, so on success
		/// each gets arcFilepath prepended, or set to arcFilepath when it is empty.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static ERetcode GetFiles(/*in*/ string p_arcFilepath, /*out*/ out List<Entry> p_result, /*in*/string p_tempFolderPath,
			List<string> p_srcPwd = null)
		{
			var arcFilepath = p_arcFilepath;
			ERetcode rc = GetFilesImpl(arcFilepath, out p_result, p_tempFolderPath, p_srcPwd);
			if (rc == 0)
				p_result.ForEach(e => e.archive  = e.archive.IsNullOrEmpty() ? arcFilepath : arcFilepath + PathEx.dirSep + e.archive );

			return rc;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static ERetcode ExtractFileToTemp(/*in*/ string arcFilepath, /*in*/ string file, /*in*/string tempFolderPath,
			/*out*/ out string resultFilepath, List<string> srcPwd = null)
		{
            // A folder starting with the OsHelpers placeholder prefix has that prefix replaced by
            // the real temp path.
            if (tempFolderPath.StartsWith(OsHelpers.rfc2797_appdata_img))
                tempFolderPath = tempFolderPath.Replace(OsHelpers.rfc2797_appdata_img, LongPath.GetTempPath());

            // Each extraction goes into its own folder from Func.GetUniqueFolder, so GetFilesImpl
            // can delete that whole folder afterwards.
            var tempFolderPath_New = Func.GetUniqueFolder(tempFolderPath, PFS.BundleTemp, true);

			return ExtractFileTo(arcFilepath, file, tempFolderPath_New, out resultFilepath, srcPwd);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static ERetcode ExtractFileTo(/*in*/string arcFilepath, /*in*/ string file, /*in*/string outFolder, 
			/*out*/ out string resultFilepath, List<string> srcPwd = null)
		{
			resultFilepath = "";
			ERetcode rc = ERetcode.rc_UndefinedError;
			// With no passwords one attempt is made with an empty password; otherwise rc keeps the
			// code of the last password tried.
			if (srcPwd.IsNullOrEmpty())
				rc = ExtractFileToImpl(arcFilepath, file, outFolder, out resultFilepath, "");
			else
				foreach (var pwd in srcPwd) // NOT IsNullOrWhiteSpaceANY because empty password allowed to "not protected archives"
				{
					rc = ExtractFileToImpl(arcFilepath, file, outFolder, out resultFilepath, pwd);
					if (rc == 0) break;
				}

			return rc;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static ERetcode ExtractFilesByMaskTo(/*in*/string arcFilepath, /*in*/string outFolder,
			/*out*/ out List<Entry> resultFiles, /*in*/ExtractFilesParam param)
		{
			// The list is created here and filled by the recursive helpers, so nested archives
			// append to the same instance.
			resultFiles = new List<Entry>();

			var rc = ExtractFilesByMaskToImpl(arcFilepath, outFolder, resultFiles, param);
			// A successful run that matched nothing is reported as rc_FilesNotFound.
			if (rc == 0)
				if (resultFiles.IsNullOrEmpty()) 
					return ERetcode.rc_FilesNotFound;
				else 
					return ERetcode.rc_Ok;

			return rc;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static ERetcode ExtractFilesByMaskToImpl(/*in*/string arcFilepath, /*in*/string outFolder,
			/*out*/ List<Entry> resultFiles, /*in*/ ExtractFilesParam param)
		{
			ERetcode rc = ERetcode.rc_UndefinedError;
			if (param.srcPwd.IsNullOrEmpty())
				rc = ExtractFilesByMaskToImpl2(arcFilepath, outFolder, resultFiles, param, "");
			else
				foreach (var pwd in param.srcPwd) // NOT IsNullOrWhiteSpaceANY because empty password allowed to "not protected archives"
				{
					// Each password restarts extraction from the first entry, so entries added by
					// a failed attempt are removed from resultFiles before the next one.
					var countBefore = resultFiles.Count;
					rc = ExtractFilesByMaskToImpl2(arcFilepath, outFolder, resultFiles, param, pwd);
					if (rc == 0) break;
					resultFiles.RemoveRange(countBefore, resultFiles.Count - countBefore);
				}

			return rc;
		}

		/// <summary>
		/// Streams all entries once with a reader, skipping directories, names failing the masks
		/// and keys rejected by IsRelativeEntryKey. A matching file is written to outFolder under
		/// its full key, so archive subfolders are recreated. A nested archive is unpacked into its
		/// own folder through ExtractFilesByMaskToImpl, so the password list is tried again, and is
		/// then deleted, so it never appears in the results; any non-zero code from it or from the
		/// callback stops this archive at once.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static ERetcode ExtractFilesByMaskToImpl2(/*in*/string arcFilepath, /*in*/string outFolder,
			/*out*/ List<Entry> resultFiles, /*in*/ ExtractFilesParam param, /*in*/ string srcPwd)
		{
			SharpCompress.Archives.IArchive archive = null;
			SharpCompress.Readers.IReader reader = null;
			var rc = ERetcode.rc_Ok;
			try
			{
				var archiveReaderOpt = new SharpCompress.Readers.ReaderOptions { Password = srcPwd, LookForHeader = true };
				if (arcFilepath.ToLowerInvariant().EndsWith(ExtsContainer.dot_rar))
				{
					archiveReaderOpt.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding()
					{
						Forced = Encoding.GetEncoding(866)
					};
				}
				archive = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, archiveReaderOpt);
				
				reader = archive.ExtractAllEntries();
				while (reader.MoveToNextEntry())
				{
					if (reader.Entry.IsDirectory) continue;
					if (!Func.IsMatchTextWithWildCardsList(LongPath.GetFileName(reader.Entry.Key), param.extractIncludeMask, false))
						continue;
					if (param.extractExcludeMask != null && Func.IsMatchTextWithWildCardsList(LongPath.GetFileName(reader.Entry.Key), param.extractExcludeMask, false))
						continue;
					if (!IsRelativeEntryKey(reader.Entry.Key))
						continue;

					// Keys keep their folder part, e.g. key "sub/a.txt" with outFolder "D:\out"
					// becomes "D:\out\sub/a.txt".
					string outfile = Func.AppendTrailingSlash(outFolder) + reader.Entry.Key;

					if (!Func.CreateFolder(LongPath.GetDirectoryName(outfile)))
						return ERetcode.rc_CantCreateOutputFolder;

					using (var fs = LongFile.Create(outfile))
					{
						reader.WriteEntryTo(fs);
					}
                    if (param.extractNestedArchives && Archive.IsArchivePath(outfile))
                    {
						rc = ExtractFilesByMaskToImpl( outfile, LongPath.GetDirectoryName(outfile), 
							resultFiles, param);
						if (rc != 0)
							return rc;
						Func.DeleteFile (outfile);
					}
					else
					{
						var entry = new Entry
						{
							path = outfile,
							size = reader.Entry.Size,
							lastModifiedTime = reader.Entry.LastModifiedTime ?? DateTime.MinValue
						};
						if (param.OnExtractFile == null) {
							resultFiles.Add(entry);
						}
						else {
							bool addToResultList;
							rc = param.OnExtractFile(entry, param, out addToResultList);
							if (rc != 0)
								return rc;
							if (addToResultList) {
								resultFiles.Add(entry);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				return GetErrCodeFromException(ex);
			}
			finally
			{
				if (archive != null) archive.Dispose();
				if (reader != null) reader.Dispose();
			}
				
			return rc;
		}

		/// <summary>
		/// Finds the first non-directory entry whose full key equals file ignoring case and writes
		/// it into outFolder under its bare file name. If no key matches, resultFilepath stays
		/// empty and rc_FileNotFound is returned.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static ERetcode ExtractFileToImpl(/*in*/string arcFilepath, /*in*/ string file, /*in*/string outFolder, /*out*/ out string resultFilepath, /*in*/string srcPwd)
		{
			var extractFile = file;
			resultFilepath = "";
			SharpCompress.Archives.IArchive archive = null;
			try
			{
				var archiveReaderOpt = new SharpCompress.Readers.ReaderOptions{ Password = srcPwd, LookForHeader = true };
				if (arcFilepath.ToLowerInvariant().EndsWith(ExtsContainer.dot_rar))
				{
					archiveReaderOpt.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding() { 
						Forced = Encoding.GetEncoding(866),
					};
				}
				archive = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, archiveReaderOpt);
				extractFile = extractFile.ToUpperInvariant();
				var filteredEntries = archive.Entries.Where(e1 => !e1.IsDirectory && extractFile == e1.Key.ToUpperInvariant());

				var entry = filteredEntries.FirstOrDefault();
				if (entry != null)
				{
					resultFilepath = Func.AppendTrailingSlash(outFolder) + LongPath.GetFileName(entry.Key);
                    // Paths under 260 characters use SharpCompress's own file writer with
                    // overwrite; longer ones are written through a LongFile stream instead.
                    if (resultFilepath.Length < 260)
						entry.WriteToFile(resultFilepath, new SharpCompress.Common.ExtractionOptions() 
                        { 
                            ExtractFullPath = false, Overwrite = true 
                        });
    				else
    					using (var fs = LongFile.Open(resultFilepath, FileMode.Create, FileAccess.Write, FileShare.None))
    					{
    						entry.WriteTo(fs);
    					}
				}
			}
			catch (Exception exc)
			{
				return GetErrCodeFromException(exc);
			}
			finally{ if (archive != null) archive.Dispose(); }
				
			if (!resultFilepath.IsNullOrEmpty()) 
				return ERetcode.rc_Ok;
			return ERetcode.rc_FileNotFound;
		}

		/// <summary>
		/// Rejects empty keys, keys containing ':' and any segment made only of two or more dots
		/// after trimming. Trace: "a/../b" has segment "..", which trims to length 0 while its
		/// trimmed length 2 exceeds 1, so it is rejected; a single "." or an empty segment from
		/// "/x" passes.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool IsRelativeEntryKey(string key)
		{
			if (key.IsNullOrEmpty() || key.IndexOf(':') >= 0)
				return false;
			return !key.Split('/', '\\').Any(s => s.Trim().TrimEnd('.').Length == 0 && s.Trim().Length > 1);
		}

		/// <summary>
		/// Checks run in this order, so each type is caught by the first test it satisfies,
		/// including derived types; anything unmatched becomes rc_BadDocumentFile.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static ERetcode GetErrCodeFromException(Exception ex)
		{
			if (ex is SharpCompress.Common.CryptographicException)
				return ERetcode.rc_IncorrectPassword;
			if (ex is FileNotFoundException)
				return ERetcode.rc_FileNotFound;
			if (ex is InvalidOperationException)
				return ERetcode.rc_InvalidOperation;
			if (ex is ArgumentException)
				return ERetcode.rc_InvalidParameter;
			if (ex is SharpCompress.Common.InvalidFormatException)
				return ERetcode.rc_FileFormatNotSupported;
			if (ex is OutOfMemoryException)
				return ERetcode.rc_OutOfMemory;
			return ERetcode.rc_BadDocumentFile;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsArchivePath(string path)
		{ 
			return IsArchiveExt((LongPath.GetExtension(path))); 
		}

		/// <summary>
		/// Accepts the extension with or without a leading dot, ignoring case, so ".ZIP" and "7z"
		/// match; null or empty gives false.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsArchiveExt(string ext)
		{ 
			if (ext.IsNullOrEmpty())
				return false;
			if (ext[0] == '.')
				ext = ext.Substring(1);

			var lext = ext.ToLowerInvariant();

			if (lext == "zip" || lext == "rar" || lext == "7z" || lext == "bundle" || lext == "001") 
				return true;

			return false;
		}

		/// <summary>
		/// Known sort values return a new ordered list; any other value returns the given list
		/// unchanged. Null dates sort first when ascending.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<Entry> SortBy(this List<Entry> list, SortAttachments sa)
		{
			switch (sa)
			{
				case SortAttachments.Name:             list = list.OrderBy(x => LongPath.GetFileName(x.path)          , new SimpleLogicalStringComparer()).ToList(); break;
				case SortAttachments.Type:             list = list.OrderBy(x => LongPath.GetExtension(x.path)).ToList(); break;
				case SortAttachments.Size:             list = list.OrderBy(x => x.size).ToList(); break;
				case SortAttachments.Date:             list = list.OrderBy(x => x.lastModifiedTime).ToList(); break;
				case SortAttachments.NameDescending:   list = list.OrderByDescending(x => LongPath.GetFileName(x.path), new SimpleLogicalStringComparer()).ToList(); break;
				case SortAttachments.TypeDescending:   list = list.OrderByDescending(x => LongPath.GetExtension(x.path)).ToList(); break;
				case SortAttachments.SizeDescending:   list = list.OrderByDescending(x => x.size).ToList(); break;
				case SortAttachments.DateDescending:   list = list.OrderByDescending(x => x.lastModifiedTime).ToList(); break;
			}
			return list;
		}

		/// <summary>
		/// StrCmpLogicalW compares digit runs as numbers, so "file2" orders before "file10".
		/// </summary>
		private class SimpleLogicalStringComparer : IComparer<string>
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			public int Compare(string a, string b) { return NativeMethods.StrCmpLogicalW(a, b); }
		}

		/// <summary>
		/// Lists arcFilepath, then for every entry that looks like an archive extracts it to a temp
		/// folder, lists it recursively and appends its entries with archive set to the path chain
		/// inside the outer archive. The nested archive's own entry stays in the list. A nested
		/// archive that fails to extract or list adds no entries and does not change the returned
		/// rc_Ok.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static ERetcode GetFilesImpl(/*in*/ string arcFilepath, /*out*/ out List<Entry> result, /*in*/string tempFolderPath, /*in*/ List<string> srcPwd)
		{
			var singleArc = tempFolderPath;
			var rc = GetFiles(arcFilepath, out result);
			if (rc != 0) return rc;
			// Nested entries are collected separately and added after the loop, since result
			// cannot change while it is being enumerated.
			var listAterAdd = new List<Entry>();
			foreach (Entry entry in result)
			{
				if (IsArchivePath(entry.path))
				{
					// Without a temp folder the placeholder prefix is used, which
					// ExtractFileToTemp turns into the system temp path.
					if(singleArc.IsNullOrEmpty())
						singleArc =  OsHelpers.rfc2797_appdata_img;

					string tempFile;
					rc = ExtractFileToTemp(arcFilepath, entry.path, singleArc, out tempFile, srcPwd);
					if (rc == 0)
					{
						List<Entry> lstEntryAttach;
						rc = GetFilesImpl(tempFile, out lstEntryAttach, singleArc, srcPwd);
						if (rc == 0)
						{
							lstEntryAttach.ForEach(en => { en.archive = entry.path + (string.IsNullOrEmpty(en.archive)?"":PathEx.dirSep + en.archive); listAterAdd.Add(en);});
						}
					}
					// Removes the unique folder made for this nested archive once its listing is
					// done.
					Func.DeleteFolder(LongPath.GetDirectoryName(tempFile));
				}
			}
			result.AddRange(listAterAdd);

			return ERetcode.rc_Ok;
		}
	}
}
