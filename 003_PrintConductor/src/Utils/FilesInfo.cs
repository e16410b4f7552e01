/*
 * Maps file types to their extensions, display names and leading-byte signatures, and answers
 * lookups by extension, by a file's first bytes or by a caller's byte buffer. The static FilesDB
 * table is the single source. Each FilesInfo instance copies it into its own formatsDescrition
 * list the first time a lookup finds that list empty, so callers never need an explicit
 * initialisation step. Lookups scan that list in table order and return the first hit. The static
 * predicates group FileType values into categories such as archives, attachment carriers,
 * multipage and raster, and they do not consult the table.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
#pragma warning disable 414

namespace Utils
{
	// module with info about file formats we support and API for manipulating with this info
	public class FilesInfo
	{
		/// <summary>
		/// Row order matters because every lookup returns the first matching row. For example,
		/// ".csv" is listed under both Xls and Csv, so an extension lookup for ".csv" yields
		/// FileType.Xls, because the Xls row comes first. The first extension in each row is also
		/// the one reported by GetFileExtensionByType and EnumAllExtensions.
		/// </summary>
		static FileItemInfo[] FilesDB = new[] {
			// format												extensions					FileTypeName					signature
			new FileItemInfo(FileType.Doc,		".doc;.dot",				"Microsoft Word Document",		""					),
			new FileItemInfo(FileType.DocX,		".docx;.docm;.dotx;.dotm",	"Microsoft Word Document",		""					),
			new FileItemInfo(FileType.Xls,		".xls;.xlt;.csv",			qq.__ChMsWrDo,					""					),
			new FileItemInfo(FileType.XlsX,		".xlsx;.xlsm;.xlsb;.xltx;.xltm", qq.__ChMsExSh,				""					),
			new FileItemInfo(FileType.Ppt,		".ppt;.pot",				qq.__ChMsPoPr,					""					),
			new FileItemInfo(FileType.PptX,		".pptx;.pptm;.potx;.potm",	qq.__ChMsPrPr,					""					),
			new FileItemInfo(FileType.Vsd,		".vsd;.vst",				qq.__ChMsViDr,					""					),
			new FileItemInfo(FileType.VsdX,		".vsdx;.vsdm;.vstx;.vstm",	qq.__ChMsViDr,					""					),
			new FileItemInfo(FileType.Pub,		".pub",						qq.__ChMsPu,					""					),
			new FileItemInfo(FileType.Msg,		".msg",						"Outlook Mail Item",			""					),
			new FileItemInfo(FileType.Eml,		".eml",						"E-Mail",						""					),
			new FileItemInfo(FileType.One,		".one",						qq.__ChMsOn,					""					),
			new FileItemInfo(FileType.Mpp,		".mpp",						qq.__ChMsPrDo,					""					),
			new FileItemInfo(FileType.Odt,		".odt",						"",								""					),
			new FileItemInfo(FileType.Ods,		".ods",						"",								""					),
			new FileItemInfo(FileType.Odp,		".odp",						"",								""					),
			new FileItemInfo(FileType.Odg,		".odg",						"",								""					),
			new FileItemInfo(FileType.Odf,		".odf",						qq.__ODF_layoutDoc,				""					),
			new FileItemInfo(FileType.Xps,		".xps",						qq.__ChMsFiSpPa,				""					),
			new FileItemInfo(FileType.Pdf,		".pdf;.ai",					qq.__ChAaDo,					qq.__Sign__PDF_DRW	),
			new FileItemInfo(FileType.Html,		".htm;.html;.xhtml",		qq.__Yan238nrb0u02,				""					),
			new FileItemInfo(FileType.Mht,		".mht;.mhtml;.nws",			qq.__NbN749NB,					""					),
			new FileItemInfo(FileType.Rtf,		".rtf",						qq.__ChRiTeFo,					qq.__Sign_RTF		),
			new FileItemInfo(FileType.Wpd,		".wpd",						qq.__ChWoPePr,					qq.__Sign_WPD20		),
			new FileItemInfo(FileType.Text,		".txt;.log",				qq.__ChPlTeDo,					""					),
			new FileItemInfo(FileType.Csv,		".csv",						qq.__CoSeVa,					""					),
			new FileItemInfo(FileType.Dwg,		".dwg",						qq.__AuTeDaGrDr,				""					),
			new FileItemInfo(FileType.Dxf,		".dxf",						qq.__Nb8r1367r,					""					),
			new FileItemInfo(FileType.Eprt,		".eprt",					"",								""					),
			new FileItemInfo(FileType.Eprtx,	".eprtx",					"",								""					),
			new FileItemInfo(FileType.Easm,		".easm",					"",								""					),
			new FileItemInfo(FileType.Easmx,	".easmx",					"",								""					),
			new FileItemInfo(FileType.Edrw,		".edrw",					"",								""					),
			new FileItemInfo(FileType.Edrwx,	".edrwx",					"",								""					),
			new FileItemInfo(FileType.Sldprt,	".sldprt",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.Sldasm,	".sldasm",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.Slddrw,	".slddrw",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.Prtdot,	".prtdot",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.Asmdot,	".asmdot",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.Drwdot,	".drwdot",					qq.__SowaKadrProEnInCa,			""					),
			new FileItemInfo(FileType.ThreeDxml,".3dxml",					qq.__DassaulousUdssteme,		""					),
			new FileItemInfo(FileType.Stl,		".stl",						"StL",							""					),
			new FileItemInfo(FileType.Cals,		".cals",					"CALS",							""					),
			new FileItemInfo(FileType.Prt,		".prt",						"PRT",							""					),
			new FileItemInfo(FileType.Xpr,		".xpr",						"XPR",							""					),
			new FileItemInfo(FileType.Asm,		".asm",						"ASM",							""					),
			new FileItemInfo(FileType.Xas,		".xas",						"XAS",							""					),
			new FileItemInfo(FileType.Idw,		".idw",						"IDW Assembly file",			""					),
			new FileItemInfo(FileType.Ipt,		".ipt",						"IPT Part Model File",			""					),
			new FileItemInfo(FileType.Iam,		".iam",						"IAM Assembly Model File",		""					),
			new FileItemInfo(FileType.Ipn,		".ipn",						"IPN Presentation File",		""					),
			new FileItemInfo(FileType.Svg,		".svg",						qq.__EncUwa9SetUh,				""					),
			new FileItemInfo(FileType.Svgz,		".svgz",					qq.__Cotal2Vesgses,				""					),
			new FileItemInfo(FileType.Jpeg,		".jpeg;.jpg",				qq.__JnPgPhOpGr,				qq.__Sign_JPEG		),
			new FileItemInfo(FileType.Tiff,		".tiff;.tif",				qq.__3ra_GuiFiYiFo,				qq.__Sign_TIFF		),
			new FileItemInfo(FileType.Png,		".png",						qq.__PpHeAscxGpMr,				qq.__Sign_PNG		),
			new FileItemInfo(FileType.Gif,		".gif",						qq.__Cv02ger,					qq.__Sign_GIF		),
			new FileItemInfo(FileType.Bmp,		".bmp;.jff",				qq.__WiAiCbutAaMbcd,			qq.__Sign_BMP		),
			new FileItemInfo(FileType.Dcx,		".dcx",						qq.__IbfePhnxescAsnOnFe,		qq.__Sign_DCX		),
			new FileItemInfo(FileType.Pcx,		".pcx",						qq.__PaIbetteHeCeRnWe,			""					),
			new FileItemInfo(FileType.Tga,		".tga",						qq.__TaPauAaMbcd,				""					),
			new FileItemInfo(FileType.Psd,		".psd",						qq.__Ph8oiwAaecExOs,			qq.__Sign_PSD		),
			new FileItemInfo(FileType.Jbig,		".jbig",					qq.__Jg80422aIcFeIe,			""					),
			new FileItemInfo(FileType.Dicom,	".dcm;.ima",				qq.__CoOfDiIgonsMi,				""					),
			new FileItemInfo(FileType.CalsRaster,".cal;.rst",				qq.__CalsRasOn,					""					),
			new FileItemInfo(FileType.Wmf,		".wmf;.emf;.emz",			qq.__Wi_ScDcIdm,				""					),
			new FileItemInfo(FileType.Snp,		".snp",						qq.__ApAwAiIm,					""					),
			new FileItemInfo(FileType.Pcl,		".pcl;.pxl",				qq.__PaCoLa,					""					),
			new FileItemInfo(FileType.Xml,		".xml",						qq.__XnMa,						""					),
			new FileItemInfo(FileType.Ps,		".ps",						qq.__ApSc,						""					),
			new FileItemInfo(FileType.Cgm,		".cgm",						qq.__CoGaMe,					""					),
			new FileItemInfo(FileType.Dwf,		".dwf",						qq.__AuWaFoLDaAl,				""					),
			new FileItemInfo(FileType.Dwfx,		".dwfx",					qq.__AuWaFoLDaAl,				""					),
			new FileItemInfo(FileType.Cdr,		".cdr",						qq.__CoDa,						""					),
			new FileItemInfo(FileType.Swf,		".swf",						qq.__ShWaFi,					""					),
			new FileItemInfo(FileType.Hpgl,		".hpgl;.plo;.hgl;.gl2",		qq.__HePaGrLa,					""					),
			new FileItemInfo(FileType.Zpl,		".zpl",						qq.__ZePr,						""					),
			new FileItemInfo(FileType.Epl,		".epl",						qq.__EpSeLa,					""					),
			new FileItemInfo(FileType.Mcdx,		".mcdx",					qq.__MaCaDr,					""					),
			new FileItemInfo(FileType.Mctx,		".mctx",					qq.__MaCaDr,					""					),
			new FileItemInfo(FileType.Xmcd,		".xmcd",					qq.__XmMaCaDr,					""					),
			new FileItemInfo(FileType.Dft,		".dft",						qq.__DeFrTr,					""					),
			new FileItemInfo(FileType.Pst,		".pst",						qq.__NbB,						""					),
			new FileItemInfo(FileType.Ost,		".ost",						qq.__NbB,						""					),
			new FileItemInfo(FileType.Zip,		".zip;.apk",				"",								""					),
			new FileItemInfo(FileType.Rar,		".rar;.r00",				"",								qq.__Sign_RAR		),
			new FileItemInfo(FileType.SevenZip,	".7z;.002",					"",								qq.__Sign_7z		),
			new FileItemInfo(FileType.Tar,		".tar",						"",								""					),
			new FileItemInfo(FileType.GZip,		".gz;.tgz",					"",								""					),
			new FileItemInfo(FileType.P7m,		".p7m",						"",								""					),
		};

		/// <summary>
		/// One raw row of FilesDB as written in the table, with extensions and signatures still
		/// packed into ';'-separated strings. Only the signatures are unpacked here, in the
		/// constructor.
		/// </summary>
		public class FileItemInfo
		{
			public FileType type;                       // тип
			public string ext;                          // все возможные расширения для него через ;
			public string name;                         // описание словами
			public List<byte[]> signs;                  // сигнатуры типа файла
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			public FileItemInfo(FileType type, string ext, string name, string sign_str = "")
			{
				this.type = type;
				this.ext = ext;
				this.name = name;
				// Split on a string with no ';' returns a one-element array, so this list is never
				// empty and the Count check below always passes. Each segment becomes its own
				// signature.
				var signature_list = sign_str.Split(';').ToList();
				if(signature_list.Count > 0)
				{
					signs = new List<byte[]>();
					foreach(var signature in signature_list)
					{
						// Each char is cast to a byte, which keeps only its low 8 bits, so
						// signature strings map one char to one byte. A two-char segment becomes a
						// two-byte array compared against the file's first two bytes.
						var item = new byte[signature.Length];
						signs.Add(item);
						for(var i = 0; i < signature.Length; i++)
							item[i] = (byte)signature[i];
					}
				}
			}
		}

		/// <summary>
		/// The per-instance, unpacked form of a format entry that lookups actually search. The
		/// extension list is split out, and there is room for application and user-extension data.
		/// Neither constructor sets possibleAppsOriginal, possibleApps or userAddedExts, so these
		/// stay null unless assigned after construction.
		/// </summary>
		public class FileFormatDescripion
		{
			public FileType type;                       // тип
			public string name;                         // описание словами
			public List<byte[]> signs;                  // сигнатуры типа файла
			public List<AppId> possibleAppsOriginal;
			public List<AppId> possibleApps;           // информация о том какие программы поддерживают данный формат
			public List<string> exts;                   // все расширения соотв. этому типу файла
			public List<string> userAddedExts;          // добавленные полльзователем расширения, которые мы считаем обрабатываемыми как данный тип файла
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			public FileFormatDescripion()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public FileFormatDescripion(FileItemInfo rhs)
			{
				type = rhs.type;
				name = rhs.name;
				// This assigns the same list object as the source row, so the signature arrays are
				// shared between FilesDB and every FilesInfo instance built from it.
				signs = rhs.signs;
				// Extensions keep their leading dot and their lower-case spelling from the table,
				// so lookups must pass an extension in that same form to match.
				exts = rhs.ext.Split(';').ToList();
			}
		}
		
		// список доступных форматов
		List<FileFormatDescripion> formatsDescrition;

		/// <summary>
		/// The list starts empty and is filled lazily by SaveAsDefaultDescriptions on the first
		/// lookup.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public FilesInfo()
		{
			formatsDescrition = new List<FileFormatDescripion>();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public FileFormatDescripion GetFileDescrByType(FileType type)
		{
			// The lazy fill is repeated at the top of each public lookup, so any of them can be
			// called first.
			if (formatsDescrition.Count == 0)
				SaveAsDefaultDescriptions();
			// The first row with this type wins. A type that has no row in FilesDB, such as
			// FileType.Wps, gives -1 and therefore null.
			var idx = formatsDescrition.FindIndex(x => x.type == type);
			if (idx == -1)
				return null;
			return formatsDescrition[idx];
		}

		/// <summary>
		/// Resolves a path's type either from its content or from its extension. When bySignature
		/// is true the extension is ignored entirely and the file is opened. Otherwise the file is
		/// never touched, so a missing file still resolves by name.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public ERetcode GetFileType(string filepath, out FileType result, bool bySignature)
		{
			result = FileType.Unknown;

			if (formatsDescrition.Count == 0)
				SaveAsDefaultDescriptions();

			if (bySignature)
				return GetFileTypeBySignature(filepath, ref result);

			// An empty or missing extension is reported as rc_InvalidParameter, which is separate
			// from rc_UnsupportedFileType for an extension that is present but has no row.
			var ext = Path2.GetExtLower(filepath);
			if (ext.IsNullOrEmpty())
				return ERetcode.rc_InvalidParameter;

			foreach (var info in formatsDescrition)
			{
				if (info.exts.Any(x => x == ext))
				{
					result = info.type;
					return ERetcode.rc_Ok;
				}
			}

			return ERetcode.rc_UnsupportedFileType;
		}

		/// <summary>
		/// Looks up a bare extension, which must include the leading dot because table entries
		/// carry it. A null argument throws at ToLowerInvariant instead of returning a code.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public ERetcode GetFileType(string ext, out FileType result)
		{
			result = FileType.Unknown;

			if (formatsDescrition.Count == 0)
				SaveAsDefaultDescriptions();

			// Lower-casing makes the match case-insensitive, so ".PDF" finds the Pdf row.
			ext = ext.ToLowerInvariant();

			foreach (var info in formatsDescrition)
			{
				if (info.exts.Any(x => x == ext))
				{
					result = info.type;
					return ERetcode.rc_Ok;
				}
			}

			return ERetcode.rc_UnsupportedFileType;
		}

		/// <summary>
		/// Returns the first extension listed for the type. For example, Jpeg gives ".jpeg", not
		/// ".jpg". When the type has no row, GetFileDescrByType returns null and the ?? falls back
		/// to defValue.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public string GetFileExtensionByType(FileType type, string defValue = "ext")
		{
			var descr = GetFileDescrByType(type);
			return descr?.exts[0] ?? defValue;
		}

		/// <summary>
		/// Private and without its own lazy fill, so it relies on GetFileType having populated
		/// formatsDescrition before calling it.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private ERetcode GetFileTypeBySignature(string filepath, ref FileType result)
		{
			if (!File.Exists(filepath))
				return ERetcode.rc_FileNotFound;

			try
			{
				// Only the first 256 bytes are read, so a signature longer than this cannot be
				// fully present in the buffer.
				const int HeaderMaxSize = 256;
				byte[] fileBegin = new byte[HeaderMaxSize];
				using (var file = File.Open(filepath, FileMode.Open, FileAccess.Read))
				{
					// Read may return fewer bytes than requested. Any unread tail of the buffer
					// stays zero and is still included in the comparisons. Returning from inside
					// the using block still closes the file.
					if (file.Read(fileBegin, 0, fileBegin.Length) == 0)
						return ERetcode.rc_FileHasZeroLength;

					// Rows are tried in table order and a row's signatures in their listed order.
					// The first match decides the type.
					foreach (var info in formatsDescrition)
					{
						foreach (var signature in info.signs)
						{
							if (Func.ByteArrayCompare(fileBegin, 0, signature, 0, signature.Length))
							{
								result = info.type;
								return ERetcode.rc_Ok;
							}
						}
					}
				}
			}
			catch (Exception)
			{
				// Any exception from opening or reading, not just a permissions failure, is
				// reported under this one code.
				return ERetcode.rc_FileAccessDenied;
			}

			// Reached when no signature matched; like the byte-array overload, this is
			// rc_UnsupportedFileType.
			return ERetcode.rc_UnsupportedFileType;
		}

		/// <summary>
		/// Does the same signature matching as the file-based path but on a buffer the caller
		/// already holds, with no I/O. Each signature is compared from offset 0 for its own length.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public ERetcode GetFileType(byte[] fileBegin, out FileType result)
		{
			result = FileType.Unknown;
			if (formatsDescrition.Count == 0)
				SaveAsDefaultDescriptions();
			foreach (var info in formatsDescrition)
			{
				foreach (var signature in info.signs)
				{
					if (Func.ByteArrayCompare(fileBegin, 0, signature, 0, signature.Length))
					{
						result = info.type;
						return ERetcode.rc_Ok;
					}
				}
			}
			return ERetcode.rc_UnsupportedFileType;
		}

		/// <summary>
		/// Clears first so that a refill cannot duplicate entries. It rebuilds the list in FilesDB
		/// order, which keeps the first-match rule consistent with the table.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SaveAsDefaultDescriptions()
		{
			formatsDescrition.Clear();
			foreach (var item in FilesDB)
				formatsDescrition.Add(new FileFormatDescripion(item));
		}

		/// <summary>
		/// Works from the static table, so it needs no instance. It returns one entry per FilesDB
		/// row, the first extension of that row. Types with several extensions, such as Tiff,
		/// contribute only ".tiff".
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<string> EnumAllExtensions()
		{
			var result = new List<string>();
			foreach (var obj in FilesDB)
			{
				var arr = obj.ext.Split(';');
				result.Add(arr[0]);
			}
			return result;
		}

		/// <summary>
		/// Archive types by enum. P7m, Pst and Ost are not archives here; ContainerButNotArchive
		/// covers those.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsArchive(FileType ftype)
		{
			switch (ftype)
			{
				case FileType.Zip:
				case FileType.Rar:
				case FileType.SevenZip:
				case FileType.Tar:
				case FileType.GZip:
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// Despite its name, this overload tests for archive extensions, not mail or PDF types. The
		/// upper-casing makes the check case-insensitive, so "a.Zip" returns true.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool CanHasAttachments(string filepath)
		{
			string ext = Path.GetExtension(filepath).ToUpperInvariant();
			switch (ext)
			{
				case ".RAR":
				case ".ZIP":
				case ".7Z":
				case ".TAR":
				case ".GZ":
				case ".R00":
				case ".TGZ":
				case ".002":
				case ".APK":
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// Types that can carry embedded items: mail messages, PDF, mailbox stores and P7m. The set
		/// includes every type that ContainerButNotArchive accepts.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool CanHasAttachments(FileType ftype)
		{
			switch (ftype)
			{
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
		/// Only Tiff, Gif and Pdf are reported as able to carry metadata.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool CanHasMetadata(FileType ftype)
		{
			switch (ftype)
			{
				case FileType.Tiff:
				case FileType.Gif:
				case FileType.Pdf:
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// All the labels fall through to a single return true. The comments between them only
		/// group the types and do not change the result.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool CanBeMultipage(FileType ftype)
		{
			switch (ftype)
			{
				// container formats
				case FileType.Doc:
				case FileType.Xls:
				case FileType.Ppt:
				case FileType.Pub:
				case FileType.Vsd:
				case FileType.Mpp:
				// Wps has no row in FilesDB, so it can be classified here even though extension
				// and signature lookups never produce it.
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
					// multipage text formants
				case FileType.Xml:
				case FileType.Mht:
				case FileType.Rtf:
				case FileType.Wpd:
				case FileType.Text:
				case FileType.Csv:
					// multipage CAD formats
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
					// multilayer raster formats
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
		/// Extension-based archive test using LongPath. It upper-cases the extension and accepts
		/// only these five, so ".tar", ".r00", ".002" and ".apk" return false here.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsArchive(string filepath)
		{
			string ext = LongPath.GetExtension(filepath).ToUpperInvariant();
			if (ext == ".7Z" || ext == ".GZ" || ext == ".RAR" || ext == ".TGZ" || ext == ".ZIP")
				return true;
			return false;
		}

		/// <summary>
		/// Besides the image formats, the Inventor-style types Idw, Ipt, Iam and Ipn are also
		/// classified as raster here.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsRaster(FileType ftype)
		{
			switch (ftype)
			{
				case FileType.Tiff:
				case FileType.Jpeg:
				case FileType.Tga:
				case FileType.Bmp:
				case FileType.Jbig:
				case FileType.Png:
				case FileType.Gif:
				case FileType.Dcx:
				case FileType.Pcx:
				case FileType.Idw:
				case FileType.Ipt:
				case FileType.Iam:
				case FileType.Ipn:
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// Types that hold other items but are not archives. None of them is accepted by
		/// IsArchive(FileType), and all three are accepted by CanHasAttachments(FileType).
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool ContainerButNotArchive(FileType ftype)
		{
			switch(ftype)
			{
				case FileType.Pst:
				case FileType.Ost:
				case FileType.P7m:
					return true;
				default:
					return false;
			}
		}
	}
}
