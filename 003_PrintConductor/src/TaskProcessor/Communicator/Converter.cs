/*
 * Asks a conversion service, through a "formats" command, which input file types can produce each
 * shown output type, and caches the answer as (input, output) pairs that both CanConvertFile
 * overloads look up. LoadFormatSettings runs lazily on each CanConvertFile call but fills the
 * cache only once; a failed request leaves one (Unknown, Unknown) pair, so the request is not
 * retried. Apps from the reply's notAcrobat list that are not usable are indexed by the file types
 * of their extensions, so a failed check can name the app that is needed. The class also loads and
 * saves per-output-format ini settings and builds the output path for outputs that are not split.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utils;

namespace TaskProcessor.Communicator
{
    public class Converter : TaskInvoker
    {
        /// <summary>
        /// Holds (input type, output type) pairs; a non-zero count marks the cache as loaded.
        /// </summary>
        private HashSet<Tuple<FileType, FileType>> _formatSettingsList;
        /// <summary>
        /// Maps an input file type to apps that handle it but are not usable, each with its status.
        /// </summary>
        private Dictionary<FileType, List<Tuple<AppId, AppStatus>>> _noneAcrobatFormats;
        /// <summary>
        /// Replaced by the reply's notAcrobat list, and becomes null when GetIntList returns null.
        /// </summary>
        internal List<AppId> GeneralAppsExceptAcrobat;

        public Converter()
        {
            _formatSettingsList = new HashSet<Tuple<FileType, FileType>>();
            _noneAcrobatFormats = new Dictionary<FileType, List<Tuple<AppId, AppStatus>>>();
            GeneralAppsExceptAcrobat = new List<AppId>();
        }

        public override void LoadCommunicatorSetting(IniFile ini, string section, bool iniFileReadenOk)
        {
            base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);

            // required setting defaults (if not in ini)
            if (enabledHelpers.IsEmpty() && !iniFileReadenOk)
                enabledHelpers.Add(HelperId.Acrobat);
        }

        public override void LoadAdditionalSettings(IniFile ini)
        {
            base.LoadAdditionalSettings(ini);
        }

        public override void SaveAdditionalSettings(IniFile ini)
        {
            base.SaveAdditionalSettings(ini);
        }

        public void LoadOutFormatSettings(IniFile ini, string sectionNamePrefix)
        {
            // Each entry of ofms reads its own section, named by the prefix plus its Name.
            foreach (var it in ofms.Values) { it.Load(ini, sectionNamePrefix + it.Name); }

            string section = sectionNamePrefix + "PNG";
            pngColorspace = (PixelType)((uint)ini.GetInt(section, "colorspace", (int)PixelType.PT_RGB_24));

            section = sectionNamePrefix + "TXT";
            textOcr = ini.GetBool(section, "ocr", false);

            section = sectionNamePrefix + "TIFF";
            tiffColorspace = (PixelType)((uint)ini.GetInt(section, "colorspace", (int)PixelType.PT_RGB_24));
            // Compression and insertTo default to -1 when the keys are absent.
            tiffCompression = (TiffCompression)ini.GetInt(section, "compression", -1);
            tiffMultipage = (MultipageType)ini.GetInt(section, "multipage", (int)MultipageType.Append);
            tiffInsertTo = ini.GetInt(section, "insertTo", -1);
            tiffDithering = ini.GetBool(section, "dithering", true);
            tiffCombineFile = ini.GetString(section, "combinefile", "");
        }

        public void SaveOutFormatSettings(IniFile ini, string sectionNamePrefix)
        {
            // Keys are written under the same section names that LoadOutFormatSettings reads, so
            // the two stay symmetric.
            foreach (var it in ofms.Values) { it.Save(ini, sectionNamePrefix + it.Name, false); }

            string section = sectionNamePrefix + "PNG";
            ini.SetInt(section, "colorspace", (int)pngColorspace);

            section = sectionNamePrefix + "TXT";
            ini.SetBool(section, "ocr", textOcr);

            section = sectionNamePrefix + "TIFF";
            ini.SetInt(section, "colorspace", (int)tiffColorspace);
            ini.SetInt(section, "compression", (int)tiffCompression);
            ini.SetInt(section, "multipage", (int)tiffMultipage);
            ini.SetInt(section, "insertTo", tiffInsertTo);
            ini.SetBool(section, "dithering", tiffDithering);
            ini.SetString(section, "combinefile", tiffCombineFile);
        }

        protected override void OnFillGlobalSettings(IniFile ini)
        {
            base.OnFillGlobalSettings(ini);

            ini.SetBool("CAD", "tryUseSHXFonts", cad_tryUseSHXFonts);
            ini.SetStringList("CAD", "SHXFontFolders", cad_SHXFontFolders);
        }

        internal ERetcode LoadFormatSettings()
        {
            // Also true after a failed request, because of the placeholder pair added below.
            if (_formatSettingsList.Count > 0)
                return ERetcode.rc_Ok;

            IniFile cmd = new IniFile();
            cmd.SetString("GENERAL", "cmdName", "formats");

            int id = 0;
            // With shown outputs [Pdf, Tiff] the request gets format_0 = Pdf and format_1 = Tiff;
            // the loop variable holds an output type despite its name.
            foreach (FileType inputFormat in shownOutFormats)
                cmd.SetInt("GENERAL", $"format_{id++}", (int)inputFormat);

            // The reply is read back from this same cmd object below.
            ERetcode rc = SendCommand(cmd);
            if (rc != ERetcode.rc_Ok)
            {
                log?.Error("Error getting formats list: " + Func.GetErrorCodeString (rc) + ". Text input only.");
                // The placeholder keeps the count above zero, so later calls return at once, and
                // no real type pair matches it.
                _formatSettingsList.Add(new Tuple<FileType, FileType>(FileType.Unknown, FileType.Unknown));
                return rc;
            }

            // The reply reuses the request keys: format_N lists the input types that can produce
            // the Nth entry of shownOutFormats, so shownOutFormats must keep the order it had when the
            // command was built.
            id = 0;
            foreach (FileType inputFormat in shownOutFormats)
            {
                int index = 0;
                while (true)
                {
                    // Reads the index-th value stored under format_id; the inner loop ends at the
                    // first value read as FileType.Unknown.
                    FileType fileType = (FileType)cmd.GetInt("GENERAL", $"format_{id}", -1, index++);
                    if (fileType == FileType.Unknown)
                        break;

                    // Stored in (input, output) order, which is the order both CanConvertFile
                    // overloads look up.
                    _formatSettingsList.Add(new Tuple<FileType, FileType>(fileType, inputFormat));
                }
                id++;
            }

            var notAcrobat = cmd.GetIntList("GENERAL", "notAcrobat");
            GeneralAppsExceptAcrobat = notAcrobat?.Cast<AppId>().ToList();

            if (GeneralAppsExceptAcrobat != null)
            {
                foreach (var appId in GeneralAppsExceptAcrobat)
                {
                    var appInfo = this.appInfo.GetAppInfo(appId);
                    // Apps that can be used are skipped, so only apps that are missing or unusable
                    // are recorded.
                    if (appInfo == null || appInfo.status == AppStatus.CanUsed)
                        continue;

                    // Extensions are split on ';', and any extension that fileInfo does not map to
                    // a type is skipped.
                    foreach (var ext in appInfo.exts.Split(';'))
                    {
                        if (fileInfo.GetFileType(ext, out FileType fileType) != ERetcode.rc_Ok)
                            continue;

                        if (!_noneAcrobatFormats.ContainsKey(fileType))
                            _noneAcrobatFormats.Add(fileType, new List<Tuple<AppId, AppStatus>>());

                        // Several apps can be listed under the same file type.
                        _noneAcrobatFormats[fileType].Add(new Tuple<AppId, AppStatus>(appId, appInfo.status));
                    }
                }
            }

            // Returns Ok even when the reply has no notAcrobat list.
            return ERetcode.rc_Ok;
        }

        public bool CanConvertFile(string filepath, out FileType fileType, out AppId needApp, out ERetcode rc)
        {
            needApp = AppId.Unknown;
            rc = ERetcode.rc_UnsupportedFileType;
            // The return code is ignored; after a failure only the placeholder is cached, so the
            // lookups below fail.
            LoadFormatSettings();
            if (GetFileType(filepath, fileInfo, out fileType) == ERetcode.rc_Ok)
            {
                // Succeeds as soon as any shown output format accepts the file's type.
                foreach (FileType outputFileType in shownOutFormats)
                {
                    if (_formatSettingsList.Contains(new Tuple<FileType, FileType>(fileType, outputFileType)))
                    {
                        rc = ERetcode.rc_Ok;
                        return true;
                    }
                }

                if (_noneAcrobatFormats.ContainsKey(fileType))
                {
                    foreach (var item in _noneAcrobatFormats[fileType])
                    {
                        // Only the first app recorded for the type is reported: WrongVersion maps
                        // to rc_IncompatibleAppVersion, and any other status to
                        // rc_ApplicationIsNotInstalled.
                        needApp = item.Item1;
                        rc = item.Item2 == AppStatus.WrongVersion ? ERetcode.rc_IncompatibleAppVersion : ERetcode.rc_ApplicationIsNotInstalled;
                        break;
                    }
                }
            }
            // Reached on every failure; rc stays rc_UnsupportedFileType unless a missing app was
            // found.
            return false;
        }

        public bool CanConvertFile(FileType src, FileType dst)
        {
            LoadFormatSettings();
            // Tuple equality compares the items, so a new tuple matches a stored pair with the
            // same types.
            return _formatSettingsList.Contains(new Tuple<FileType, FileType>(src, dst));
        }

        // puts output file name into dstFilepath if can
        internal bool _CanOutputFile(string srcFilePath, FileType ft, string outDir, out string dstFilePath)
        {
            // Text uses textMultipage, Pdf its ofms entry and Tiff tiffMultipage; for any of these
            // in Split mode the method returns false and leaves the path null, and other types
            // always pass.
            dstFilePath = null;

            // check for multipage formats...
            switch (ft)
            {
                case FileType.Text: if (textMultipage == MultipageType.Split) return false; break;
                case FileType.Pdf: if (ofms[FileType.Pdf].MultipageType == MultipageType.Split) return false; break;
                default: if (ft == FileType.Tiff && tiffMultipage == MultipageType.Split) return false; break;
            }

            MacrosWrapper mw = new MacrosWrapper
            {
                srcFilepath = srcFilePath,
                dstFileExt = fileInfo.GetFileExtensionByType(ft)
            };
            // The mask is expanded with the source path and the extension for ft, then joined to
            // outDir, so the result depends on outFileNameTemplate.
            dstFilePath = LongPath.Combine(outDir, mw.Expand(outFileNameTemplate));
            return true;
        }
    }
}
