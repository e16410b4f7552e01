/*
 * Holds the values for one source file and turns the macro names in a filename template into text
 * built from them. Expand gives a MacrosExpander an OnMacro callback. The callback maps each macro
 * name, after dropping a leading star and lowercasing, to a part of the source path, a page
 * number, a timestamp or a stored field, and passes unknown names to AdditionalMacroshandler.
 * GetExtractedFilename points the values at a file taken from a container, then expands
 * outFileNameTemplate. FillMacrosFromDict loads fields from lowercase keys, and Clone copies every
 * field except the handler.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;

namespace Utils
{
    public class MacrosWrapper
    {
        /// <summary>
        /// Expand lowercases the macro before this switch, so these constants must stay lowercase
        /// or they will never match.
        /// </summary>
        public const string Macro_SFFolder = "srcfilefolder";
        public const string Macro_SFFolderName = "srcfilefoldername";
        public const string Macro_SFName = "srcfilename";
        public const string Macro_SFExt = "srcfileext";
        public const string Macro_SFType = "srcfiletype";
        public const string Macro_SFTime = "srcfiletime";
        public const string Macro_SFPages = "srcfilepages";
        public const string Macro_SFPageNo = "srcfilepageno";
        public const string Macro_SFMPageNo = "srcfilempageno";
        public const string Macro_DFName = "dstfilename";
        public const string Macro_DFExt = "dstfileext";
        public const string Macro_WSName = "worksheetname";
        public const string Macro_ContainerName = "containername";
        public const string Macro_Time = "time";
        public const string Macro_Date = "date";
        public const string Macro_Author = "author";
        public const string Macro_Creator = "creator";
        public const string Macro_CustomText = "customtext";
        public const string Macro_Copies = "copies";

        /// <summary>
        /// With the default of 1 page, srcfilempageno expands to empty until a count above 1 is
        /// set.
        /// </summary>
        public int srcFilePages = 1;
        public int srcFilePage;
        /// <summary>
        /// A copies value of zero or less makes the copies macro return null.
        /// </summary>
        public int copies = -1;
        public string outFileNameTemplate;
        public string srcFilepath;
        public string dstFilename;
        public string dstFileExt;
        public string worksheetName;
        public string author;
        public string creator;
        public string customText;
        public string containerName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public MacrosWrapper Clone()
        {
            // AdditionalMacroshandler is not copied, so a clone has no handler until one is
            // assigned.
            var result = new MacrosWrapper
            {
                outFileNameTemplate = outFileNameTemplate,
                srcFilepath = srcFilepath,
                dstFilename = dstFilename,
                dstFileExt = dstFileExt,
                worksheetName = worksheetName,
                srcFilePages = srcFilePages,
                srcFilePage = srcFilePage,
                containerName = containerName,
                lastContainer = lastContainer,
                author = author,
                creator = creator,
                customText = customText,
                copies = copies
            };
            return result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Expand(string template, string defValue = null)
        {
            // Once any macro in this template starts with a star, every later time macro in the
            // same call defaults to the "u" format, because the flag is only ever OR-ed to true. A
            // time macro before the first starred one keeps the default stamp format.
            var isFileTime = false;
            return new MacrosExpander()
            {
                OnMacro = (macro, param) =>
                {
                    // Any exception here, for example from a bad format string or an unreadable
                    // path, is swallowed and the macro yields null, the same as an unknown name.
                    try
                    {
                        isFileTime = isFileTime || macro.StartsWith("*");
                        var exMacro = macro.TrimStart('*').ToLowerInvariant();
                        switch (exMacro)
                        {
                            case Macro_SFFolder:
                                return LongPath.GetDirectoryName(srcFilepath);
                            case Macro_SFFolderName:
                                return LongPath.GetFileName(LongPath.GetDirectoryName(srcFilepath));
                            case Macro_SFName:
                                return LongPath.GetFileNameWithoutExtension(srcFilepath);
                            case Macro_SFExt:
                                // An extension of ".pdf" yields "pdf".
                                return LongPath.GetExtension(srcFilepath).TrimStart('.');
                            case Macro_SFType:
                                var fInfo = new FilesInfo();
                                FileType ftype;
                                if (fInfo.GetFileType(srcFilepath, out ftype, false) == ERetcode.rc_Ok)
                                {
                                    var fDesc = fInfo.GetFileDescrByType(ftype);
                                    if (fDesc != null)
                                        return fDesc.name;
                                }
                                return string.Empty;
                            case Macro_SFTime:
                                // The parameter is a DateTime format string, and the default
                                // depends on whether a starred macro has been seen.
                                var defFormatFile = isFileTime ? "u" : FileTimeStampHelper.DefaultStampFormat;
                                if (param.IsNullOrEmpty())
                                    param = defFormatFile;
                                var lastModified = LongFile.GetLastWriteTime(srcFilepath);
                                return lastModified.ToString(param);
                            case Macro_SFPages:
                                return srcFilePages.ToString();
                            case Macro_SFPageNo:
                                // A page of 0 is treated as 1. The parameter is a composite format
                                // string, so page 7 with the default gives "0007".
                                var pageNo = (srcFilePage == 0) ? 1 : srcFilePage;
                                if (param.IsNullOrEmpty())
                                    param = "{0:D4}";
                                return string.Format(param, pageNo);
                            case Macro_SFMPageNo:
                                if (param.IsNullOrEmpty())
                                    param = "{0:D3}";
                                // Page 3 of 5 gives "003". A single-page source gives an empty
                                // string, and srcFilePage is used as is, with no substitution for
                                // 0.
                                return (srcFilePages > 1) ? string.Format(param, srcFilePage) : string.Empty;
                            case Macro_DFName:
                                return dstFilename;
                            case Macro_DFExt:
                                return dstFileExt;
                            case Macro_WSName:
                                // A worksheet "Sheet1" becomes "/Sheet1", which adds a path level
                                // to the generated name.
                                return string.IsNullOrEmpty(worksheetName) ? string.Empty : ("/" + worksheetName);
                            case Macro_ContainerName:
                                return (string.IsNullOrEmpty(this.containerName)) ? "" : this.containerName;
                            case Macro_Time:
                                var defFormat = isFileTime ? "u" : FileTimeStampHelper.DefaultStampFormat;
                                if (param.IsNullOrEmpty())
                                    param = defFormat;
                                var now = DateTime.Now;
                                return now.ToString(param);
                            case Macro_Date:
                                // This reuses the now variable declared in the time case. The
                                // short date uses the current culture, and the parameter is
                                // ignored.
                                now = DateTime.Now;
                                var date = now.Date;
                                return date.ToShortDateString();
                            case Macro_Author:
                                return author;
                            case Macro_Creator:
                                return creator;
                            case Macro_CustomText:
                                return customText;
                            case Macro_Copies:
                                return (copies > 0) ? copies.ToString() : null;
                            default:
                                // The handler receives the macro as written, with its star and
                                // original case.
                                if (this.AdditionalMacroshandler != null)
                                {
                                    return this.AdditionalMacroshandler(macro, param);
                                }
                                break;
                        }
                    }
                    catch { }
                    return null;
                }
            }.Expand(template, defValue);
        }
        /// <summary>
        /// Remembers the last container path, so containerName grows only when the container
        /// changes.
        /// </summary>
        private string lastContainer;

        public Func<string, string, string> AdditionalMacroshandler;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetExtractedFilename(string container, string extractedFilename)
        {
            // For a first container "box.zip" with containerName null, the result is "box#". A
            // following "inner.zip" gives "box#" + "#" + "inner#", which is "box##inner#".
            if (lastContainer != container)
            {
                lastContainer = container;
                container = Path.GetFileNameWithoutExtension(container);
                if (containerName == null)
                {
                    containerName = container + "#";
                }
                else
                {
                    containerName = containerName + "#" + container + "#";
                }
            }
            // The extracted name is combined onto the current srcFilepath, so path macros see it
            // as a path inside the container. Path.Combine drops the left part if
            // extractedFilename is rooted.
            srcFilepath = Path.Combine(srcFilepath, extractedFilename);
            // The destination extension follows the extracted file, for example "doc.txt" gives
            // "txt".
            dstFileExt = Path.GetExtension(extractedFilename).TrimStart('.');
            return Expand(outFileNameTemplate);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void FillMacrosFromDict(Dictionary<string, string> from)
        {
            // Keys are compared case-sensitively, unlike macro names in Expand, and unrecognised
            // keys are ignored.
            foreach (var item in from)
            {
                var p = item.Key;
                if (p == "dstfilename")
                    dstFilename = from[item.Key];
                else if (p == "dstfileext")
                    dstFileExt = from[item.Key];
                else if (p == "worksheetname")
                    worksheetName = from[item.Key];
                else if (p == "containername")
                    containerName = from[item.Key];
                else if (p == "author")
                    author = from[item.Key];
                else if (p == "creator")
                    creator = from[item.Key];
                else if (p == "customtext")
                    customText = from[item.Key];
                else if (p == "copies")
                    int.TryParse(from[item.Key], out copies);
            }
        }
    }
}
