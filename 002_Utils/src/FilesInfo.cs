/*
 * Identifies a file's format, as a FileType, either from its extension or from the bytes at its
 * start. Both ways use a static table of FileItemInfo entries. An instance copies that table into
 * its own list of FileFormatDescripion objects the first time any lookup finds the list empty, so
 * callers need no setup call. Every lookup scans in table order and returns the first match, so
 * earlier entries win when extensions or signatures overlap. Static helpers then sort a FileType
 * into groups such as archive, raster, multipage, or able to hold attachments or metadata.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Utils
{
	///////////////////////////////////////////////////////////////////////////
	public class FilesInfo
	{
		#region FileItemInfo
		/// <summary>
		/// One row of the static format table: a type, a semicolon-separated extension string, a
		/// display name and optional leading-byte signatures.
		/// </summary>
		public class FileItemInfo
		{
			public FileType type;
			public string ext;
			public string name;
			/// <summary>
			/// Never null after construction; it is empty for formats declared without a signature.
			/// </summary>
			public List<byte[]> signs;

			public FileItemInfo(FileType type, string ext, string name, string sign_str = "")
			{
				this.type = type;
				this.ext = ext;
				this.name = name;
				
				// Split always yields at least one element, so the Count check always passes. With
				// the default empty sign_str the only segment is empty and is skipped, leaving
				// signs empty.
				List<string> sign_list = sign_str.Split(';').ToList();
				if( sign_list.Count > 0 ) {
					signs = new List<byte[]>();
					foreach( var sgn in sign_list ) {
						if( sgn.Length == 0 ) {
							continue;
						}
						// Each character becomes one byte by a plain cast, so only the low 8 bits
						// of every char are kept. For example, "BM" gives the two bytes 0x42 0x4D,
						// and "GIF8" gives a 4-byte signature.
						var one_array = new byte[sgn.Length];
						signs.Add(one_array);
						for( int i = 0; i < sgn.Length; i++ ) {
							one_array[i] = (byte)sgn[i];
						}
					}
				}
			}
		}
		#endregion //FileItemInfo

		/// <summary>
		/// Per-instance copy of the static table, filled lazily by FillList. An empty list means
		/// not yet loaded.
		/// </summary>
		private List<FileFormatDescripion> fileTypesList = new List<FileFormatDescripion>();

		/// <summary>
		/// Returns the first descriptor whose type matches, or null when the table has no entry for
		/// that type.
		/// </summary>
		public FileFormatDescripion GetFileDescrByType(FileType type)
		{
			if( fileTypesList.Count == 0 ) {
				FillList();
			}

			var idx = fileTypesList.FindIndex(x => x.type == type);
			if( idx == -1 ) {
				return null;
			}

			return fileTypesList[idx];
		}
		///=========================================================================
		public ERetcode GetFileType(string filepath, out FileType result, bool bySignature)
		{
			result = FileType.Unknown;
			if( fileTypesList.Count == 0 ) {
				FillList();
			}

			if( bySignature ) {
				return GetFileTypeBySignature(filepath, ref result);
			}
			//else
			var ext = Path2.GetExtLower(filepath);
			// A path with no extension is rejected before the scan, and result stays
			// FileType.Unknown.
			if( ext.IsNullOrEmpty() ) {
				return ERetcode.rc_InvalidParameter;
			}
			foreach( var pair in fileTypesList ) {
				// Exact string match against the table's lowercase extensions, taken in table
				// order; the first entry that lists the extension wins.
				if( pair.exts.Any(x => x == ext) ) {
					result = pair.type;
					return ERetcode.rc_Ok;
				}
			}
			return ERetcode.rc_UnsupportedFileType;
		}
		///=========================================================================
		public ERetcode GetFileType(string ext, out FileType result)
		{
			result = FileType.Unknown;
			if( fileTypesList.Count == 0 ) {
				FillList();
			}

			ext = ext.ToLowerInvariant();
			foreach( var pair in fileTypesList ) {
				if( pair.exts.Any(x => x == ext) ) {
					result = pair.type;
					return ERetcode.rc_Ok;
				}
			}
			return ERetcode.rc_UnsupportedFileType;
		}
		///=========================================================================

		public string GetFileExtensionByType(FileType type, string defValue = "ext")
		{
			var pair = GetFileDescrByType(type);
			// exts[0] always exists because Split yields at least one element, so only a missing
			// descriptor falls back to defValue.
			var ret = pair?.exts[0] ?? defValue;
			return ret;
		}
		///=========================================================================

		private ERetcode GetFileTypeBySignature(string filepath, ref FileType result)
		{
			if( !File.Exists(filepath) ) {
				return ERetcode.rc_FileNotFound;
			}

			try {
				// Only the first 256 bytes are read, which bounds the longest usable signature. A
				// single Read may return fewer bytes; the unread tail of the buffer stays zero.
				const int bufferSize = 256;
				var buffer = new byte[bufferSize];
				using( FileStream fs = File.Open(filepath, FileMode.Open, FileAccess.Read) ) {
					var count = fs.Read(buffer, 0, buffer.Length);
					// An empty file is reported separately from a file whose bytes match no
					// signature.
					if( count == 0 ) {
						return ERetcode.rc_FileHasZeroLength;
					}

					foreach( var format in fileTypesList ) {
						// Entries declared without a signature have an empty signs list and are
						// passed over.
						foreach( var signature in format.signs ) {
							if( Func.ByteArrayCompare(buffer, 0, signature, 0, signature.Length) ) {
								result = format.type;
								return ERetcode.rc_Ok;
							}
						}
					}

					// ReSharper disable CatchAllClause
				}
			} catch {
				return ERetcode.rc_FileAccessDenied;
				// ReSharper restore CatchAllClause
			}

			// Reached when the file has data but no signature matches. It returns the same code as
			// the byte-array overload, rc_UnsupportedFileType.
			return ERetcode.rc_UnsupportedFileType;
		}
		///=========================================================================

		public ERetcode GetFileType(byte[] fileBegin, out FileType result)
		{
			result = FileType.Unknown;
			if( fileTypesList.Count == 0 ) {
				FillList();
			}

			foreach( var format in fileTypesList ) {
				foreach( var signature in format.signs ) {
					if( Func.ByteArrayCompare(fileBegin, 0, signature, 0, signature.Length) ) {
						result = format.type;
						return ERetcode.rc_Ok;
					}
				}
			}


			return ERetcode.rc_UnsupportedFileType;
		}

		/// <summary>
		/// Rebuilds the instance list from the static table, one descriptor per row and in the same
		/// order. Clearing first keeps a repeated call from doubling the entries.
		/// </summary>
		private void FillList()
		{
			fileTypesList.Clear();
			foreach( var item in fileInfoList ) {
				fileTypesList.Add(new FileFormatDescripion(item));
			}
		}

		/// <summary>
		/// Static and independent of any instance list. It returns one entry per table row, the
		/// first extension of each, so formats with aliases contribute only their first name.
		/// </summary>
		public static List<string> EnumAllExtensions()
		{
			var result = new List<string>();

			foreach( var pair in fileInfoList ) {
				var exts = pair.ext.Split(';');
				result.Add(exts[0]);
			}
			return result;
		}

		#region МАссив со всеми поддерживаемыми расширениями файлов
		/// <summary>
		/// Row order matters: every lookup returns the first matching row. Rows with a fourth
		/// argument can be detected by content; all others only by extension.
		/// </summary>
		private static FileItemInfo[] fileInfoList = {
			new FileItemInfo(FileType.Doc, "doc;dot", "Microsoft Office Word DOC"),
			new FileItemInfo(FileType.DocX, "docx;dotx;docm", "Microsoft Office Word DOCX"),
			new FileItemInfo(FileType.Xls, "xls;xlt", "Microsoft Office Excel XLS"),
			new FileItemInfo(FileType.XlsX, "xlsx;xlsb;xlsm;xltx;xltm", "Microsoft Office Excel XLSX"),
			new FileItemInfo(FileType.Ppt, "ppt;pps", "Microsoft Office Power Point PPT"),
			new FileItemInfo(FileType.PptX, "pptx;ppsx;pptm", "Microsoft Office Power Point PPTX"),
			new FileItemInfo(FileType.Vsd, "vsd", "Microsoft Office Visio VSD"),
			new FileItemInfo(FileType.VsdX, "vsdx;vsdm", "Microsoft Office Visio VSDX"),
			new FileItemInfo(FileType.Pub, "pub", "Microsoft Office Publisher PUB"),
			new FileItemInfo(FileType.Msg, "msg", "Microsoft Office Outlook MSG"),
			new FileItemInfo(FileType.Eml, "eml", "Microsoft Office Outlook Express EML"),
			new FileItemInfo(FileType.One, "one", "Microsoft OneNote Document"),
			new FileItemInfo(FileType.Mpp, "mpp", "Microsoft Project Document"),
			new FileItemInfo(FileType.Odt, "odt", "Open Office ODT"),
			new FileItemInfo(FileType.Ods, "ods", "Open Office ODS"),
			new FileItemInfo(FileType.Odp, "odp", "Open Office ODP"),
			new FileItemInfo(FileType.Odg, "odg", "Open Office ODG"),
			new FileItemInfo(FileType.Odf, "odf", "Open Office ODF"),
			new FileItemInfo(FileType.Xps, "xps", "Xps"),
			new FileItemInfo(FileType.Pdf, "pdf", "Portable Document Format", "%PDF-"),
			new FileItemInfo(FileType.Html, "htm;html", "Html Document"),
			new FileItemInfo(FileType.Mht, "mht;mhtml", "Mhtml Document"),
			new FileItemInfo(FileType.Rtf, "rtf", "Rich Text Format", "{\\rtf"),
			new FileItemInfo(FileType.Wpd, "wpd", "Word Perfect Document", "ÿWPC"),
			new FileItemInfo(FileType.Text, "txt;text", "Text file"),
			new FileItemInfo(FileType.Csv, "csv", "Comma-Separated Values"),
			new FileItemInfo(FileType.Dwg, "dwg", "Autodesk AutoCAD DWG"),
			new FileItemInfo(FileType.Dxf, "dxf", "Autodesk AutoCAD DXF"),
			new FileItemInfo(FileType.Eprt, "eprt", "Solid Works EPRT"),
			new FileItemInfo(FileType.Eprtx, "eprtx", "Solid Works EPRTX"),
			new FileItemInfo(FileType.Easm, "easm", "Solid Works EASM"),
			new FileItemInfo(FileType.Easmx, "easmx", "Solid Works EASMX"),
			new FileItemInfo(FileType.Edrw, "edrw", "Solid Works EDRW"),
			new FileItemInfo(FileType.Edrwx, "edrwx", "Solid Works EDRWX"),
			new FileItemInfo(FileType.Sldprt, "sldprt", "Solid Works SLDPRT"),
			new FileItemInfo(FileType.Sldasm, "sldasm", "Solid Works SLDASM"),
			new FileItemInfo(FileType.Slddrw, "slddrw", "Solid Works SLDDRW"),
			new FileItemInfo(FileType.Prtdot, "prtdot", "Solid Works PRTDOT"),
			new FileItemInfo(FileType.Asmdot, "asmdot", "Solid Works ASMDOT"),
			new FileItemInfo(FileType.Drwdot, "drwdot", "Solid Works DRWDOT"),
			new FileItemInfo(FileType.ThreeDxml, "3dxml", "Solid Works 3DXML"),
			new FileItemInfo(FileType.Stl, "stl", "Solid Works STL"),
			new FileItemInfo(FileType.Cals, "cals", "Solid Works CALS"),
			new FileItemInfo(FileType.Prt, "prt", "Solid Works PRT"),
			new FileItemInfo(FileType.Xpr, "xpr", "Solid Works XPR"),
			new FileItemInfo(FileType.Asm, "asm", "Solid Works ASM"),
			new FileItemInfo(FileType.Xas, "xas", "Solid Works XAS"),
			new FileItemInfo(FileType.Idw, "idw", "Autodesk Inventor IDW"),
			new FileItemInfo(FileType.Ipt, "ipt", "Autodesk Inventor IPT"),
			new FileItemInfo(FileType.Iam, "iam", "Autodesk Inventor IAM"),
			new FileItemInfo(FileType.Ipn, "ipn", "Autodesk Inventor IPN"),
			new FileItemInfo(FileType.Svg, "svg", "Scalable Vector Graphic"),
			new FileItemInfo(FileType.Svgz, "svgz", "Scalable Vector Graphic zipped"),
			new FileItemInfo(FileType.Jpeg, "jpg;jpeg;jls", "Jpeg Image", "ÿØ"),
			new FileItemInfo(FileType.Tiff, "tif;tiff", "Tiff Image", "II*\0;MM\0*"),
			new FileItemInfo(FileType.Png, "png", "Png Image", "\x89PNG\r\n\x1a\n"),
			new FileItemInfo(FileType.Gif, "gif", "Gif Image", "GIF8"),
			new FileItemInfo(FileType.Bmp, "bmp", "Bmp Image", "BM"),
			new FileItemInfo(FileType.Dcx, "dcx", "Dcx Image", "±hÞ:"),
			new FileItemInfo(FileType.Pcx, "pcx", "Pcx Image"),
			new FileItemInfo(FileType.Tga, "tga", "Tga Image"),
			new FileItemInfo(FileType.Psd, "psd", "Psd Image", "8BPS"),
			new FileItemInfo(FileType.Jbig, "jbg;jbig", "Jbig Image"),
			new FileItemInfo(FileType.Dicom, "dcm;dic", "Dicom Image"),
			new FileItemInfo(FileType.CalsRaster, "cal", "Cals raster"),
			new FileItemInfo(FileType.Wmf, "wmf;emf", "Wmf/Emf Image"),
			new FileItemInfo(FileType.Snp, "snp", "Ms Access SNAP Image"),
			new FileItemInfo(FileType.Pcl, "pcl;plt", "Printer Command Language"),
			new FileItemInfo(FileType.Xml, "xml", "Xml"),
			new FileItemInfo(FileType.Ps, "ps;eps", "Post Script"),
			new FileItemInfo(FileType.Cgm, "cgm", "Computer Graphics Metafile"),
			new FileItemInfo(FileType.Dwf, "dwf", "DesignReview"),
			new FileItemInfo(FileType.Dwfx, "dwfx", "DesignReview"),
			new FileItemInfo(FileType.Cdr, "cdr", "CorelDRAW"),
			new FileItemInfo(FileType.Swf, "swf", "Small Web Format"),
			new FileItemInfo(FileType.Hpgl, "hpgl", "Hewlett-Packard Graphics Language"),
			new FileItemInfo(FileType.Zpl, "zpl", "Zebra Print file"),
			new FileItemInfo(FileType.Epl, "epl", "Eltron Print Language"),
			new FileItemInfo(FileType.Mcdx, "mcdx", "MathCAD Prime"),
			new FileItemInfo(FileType.Mctx, "mctx", "MathCAD Prime"),
			new FileItemInfo(FileType.Xmcd, "xmcd;xmcdz", "MathCAD"),
			new FileItemInfo(FileType.Dft, "dft", "Solid Edge"),
			new FileItemInfo(FileType.Pst, "pst", "Microsoft Outlook"),
			new FileItemInfo(FileType.Ost, "ost", "Microsoft Outlook"),
			new FileItemInfo(FileType.Zip, "zip", "Zip"),
			new FileItemInfo(FileType.Rar, "rar", "Rar", "Rar!"),
			new FileItemInfo(FileType.SevenZip, "7z", "7zip", "7z¼¯'\x001c"),
			new FileItemInfo(FileType.Tar, "tar", "Tar"), 
			new FileItemInfo(FileType.GZip, "gzip", "GZip"), 
			new FileItemInfo(FileType.P7m, "p7m", "P7m Encrypted Message"),
		};
		#endregion //МАссив со всеми поддерживаемыми расширениями файлов

		/// <summary>
		/// Per-instance view of one table row, with the extension string already split into a list.
		/// </summary>
		public class FileFormatDescripion
		{
			public FileType type;
			public string name;
			public List<byte[]> signs;
			public List<AppId> possibleAppsOriginal;
			public List<AppId> possibleApps;
			public List<string> exts;
			public List<string> userAddedExts;

			public FileFormatDescripion()
			{
			}

			public FileFormatDescripion(FileItemInfo rhs)
			{
				type = rhs.type;
				name = rhs.name;
				// Shares the same list object as the table row rather than copying it, so changing
				// one instance's signs changes the static table seen by every instance.
				signs = rhs.signs;
				// The copy constructor fills only type, name, signs and exts.
				// possibleAppsOriginal, possibleApps and userAddedExts stay null.
				exts = rhs.ext.Split(';').ToList();
			}
		}

		#region Статические методы которые отвечают за определение типа файлов

		/// <summary>
		/// Возвращает истину, если файл может содержать другие файлы (т.е. является "архивом")
		/// расширение определяется корректно
		/// </summary>
		public static bool IsArchive(FileType ftype)
		{
			// Exactly the five archive types; the P7m container is handled by
			// ContainerButNotArchive instead.
			return ftype == FileType.Zip || 
				ftype == FileType.Rar || 
				ftype == FileType.SevenZip || 
				ftype == FileType.Tar || 
				ftype == FileType.GZip;
		}
		/// <summary>
		/// Возвращает истину, если файл может содержать другие файлы, но не является "архивом"
		/// </summary>
		public static bool ContainerButNotArchive(FileType ftype)
		{
			return ftype == FileType.EtsiSig ||
				   ftype == FileType.EtsiAsics ||
				   ftype == FileType.P7m;
		}
		/// <summary>
		/// Возвращает истину, если файл может содержать другие файлы (т.е. является "архивом")
		/// по расширению файла
		/// </summary>
		public static bool IsArchive(string filepath)
		{
			// Comparison is done in upper case, so ".Zip" and ".ZIP" both match. The extension
			// must carry its dot, as in ".7Z".
			var ext = LongPath.GetExtension(filepath).ToUpperInvariant();

			if( ext == ".ZIP" || ext == ".RAR" || ext == ".7Z" || ext == ".TAR" || ext == ".GZIP" ) {
				return true;
			}

			return false;
		}
		/// <summary>
		/// Возвращает истину, если файл является растровым типом (jpeg, tiff, png, bmp, ...)
		/// расширение определяется корректно
		/// </summary>
		public static bool IsRaster(FileType ftype)
		{
			// Relies on the declaration order of FileType: every member declared from Jpeg through
			// WebP counts as raster. Inserting a member inside that range makes it raster too.
			return ftype >= FileType.Jpeg && ftype <= FileType.WebP;
		}
		/// <summary>
		/// Возвращает истину, если файл скорее всего будет мультистраничным, так как его формат подразумевает это
		/// расширение определяется корректно
		/// </summary>
		public static bool CanBeMultipage(FileType ftype)
		{
			// A fixed list of types whose format usually holds several pages. Any type not named
			// here, including all archives, returns false.
			switch (ftype) {
				case FileType.Doc:
				case FileType.Xls:
				case FileType.Ppt:
				case FileType.Pub:
				case FileType.Vsd:
				case FileType.Mpp:
				case FileType.Wps:
				case FileType.Xps:
				case FileType.DocX:
				case FileType.XlsX:
				case FileType.PptX:
				case FileType.VsdX:
				case FileType.Odt:
				case FileType.Ods:
				case FileType.Odp:
				case FileType.Odg:
				case FileType.Odf:
				case FileType.Pdf:
				case FileType.Xml:
				case FileType.Mht:
				case FileType.Rtf:
				case FileType.Wpd:
				case FileType.Text:
				case FileType.Csv:
				case FileType.Dwg:
				case FileType.Dxf:
				case FileType.Eprt:
				case FileType.Eprtx:
				case FileType.Easm:
				case FileType.Easmx:
				case FileType.Edrw:
				case FileType.Edrwx:
				case FileType.Sldprt:
				case FileType.Sldasm:
				case FileType.Slddrw:
				case FileType.Prtdot:
				case FileType.Asmdot:
				case FileType.Drwdot:
				case FileType.ThreeDxml:
				case FileType.Stl:
				case FileType.Cals:
				case FileType.Prt:
				case FileType.Xpr:
				case FileType.Asm:
				case FileType.Xas:
				case FileType.Cgm:
				case FileType.Ps:
				case FileType.Tiff:
				case FileType.Gif:
				case FileType.Dcx:
				case FileType.Cdr:
				case FileType.Swf:
				case FileType.Zpl:
				case FileType.Epl:
				case FileType.Dft:
					return true;
				default:
					return false;
			}
		}
		/// <summary>
		/// Возвращает истину, если файл может содержать какое-то вложение
		/// Так как у него заданное расширение
		/// </summary>
		public static bool CanHasAttachments(string filepath)
		{
			// Path.GetExtension keeps the leading dot. Upper-casing makes the check
			// case-insensitive, so "mail.Eml" matches ".EML".
			var ext = Path.GetExtension(filepath).ToUpperInvariant();

			if( ext == ".EML" || ext == ".MSG" || ext == ".PDF" || ext == ".PST" || ext == ".OST" || ext == ".P7M" ) {
				return true;
			}

			return false;
		}
		/// <summary>
		/// Возвращает истину, если файл может содержать какое-то вложение
		/// Так как у него данный тип
		/// </summary>
		public static bool CanHasAttachments(FileType ftype)
		{
			// Covers the same six formats as the path-based overload, keyed by type instead of
			// extension.
			switch (ftype) {
				case FileType.Msg:
				case FileType.Eml:
				case FileType.Pdf:
				case FileType.Pst:
				case FileType.Ost:
				case FileType.P7m:
					return true;
				default:
					return false;
			}
		}
		/// <summary>
		/// Возвращает истину, если файл у которого есть данное расширение
		/// может содержать какие-либо метаданные (то есть сторонние данные, которые не явялются его непосредственным содержимым)
		/// </summary>
		public static bool CanHasMetadata(FileType ftype)
		{
			// Depends on enum order like IsRaster: only Pdf and the members declared from Jpeg
			// through Tiff return true.
			return ftype == FileType.Pdf || (ftype >= FileType.Jpeg && ftype <= FileType.Tiff);
		}
		#endregion //Статические методы которые отвечают за определение типа файлов
	}
}
