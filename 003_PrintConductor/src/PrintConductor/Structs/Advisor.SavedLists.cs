/*
 * Loads a list of documents to print into this window and saves the window's list back to disk. A
 * list file can be an Excel sheet, a version-7 INI file list, an older INI layout or a plain text
 * list. When loading, ConnectWrapper converts Excel input to a temporary INI file first.
 * DeleteWrapper then chooses the INI reader, the older reader (WriteWrapper) or the line reader
 * (OrderWrapper). Every parsed entry goes through ForgotWrapper, which downloads http links to a
 * temporary folder before adding them. VerifyWrapper writes the view in the format given by the
 * target's file type, using the same F_n section and key layout that DeleteWrapper reads. Values
 * missing from an entry's own settings are filled from the current settings in m_Event.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Classes;
using PrintConductor.Common;
using PrintConductor.Definitions;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Structs {
    public partial class Advisor : Window, INotifyPropertyChanged {
        /// <summary>
        /// Перевод задания в список файлов документов
        /// </summary>
        /// <param name="task">Путь к файлу списка задания</param>
        /// <param name="consumer">Число файлов в задании</param>
        internal RC ConnectWrapper(string task, bool moveattr, out int consumer, bool comparepol2) {
            // The out count must be set before anything can fail, so callers see 0 on every
            // failure path.
            consumer = 0;
            // На всякий случай
            RC rc = RC.LoadFileListFailed;
            // Log output is redirected into a single record until the finally block. There it is
            // restored, with either a success text or the failure description added.
            var rec = m_Utils.RedirectOutputTo(m_Utils?.NewRec("Load file list \"" + task + "\" failed", "e"));
            try {
                // Имя файла задания без пути и расширения - ID файла
                string _sJobID = LongPath.GetFileNameWithoutExtension(task);
                // If the type cannot be determined, the switch is skipped and the file is parsed
                // as it stands.
                if (m_Event.fileInfo.GetFileType(task, out FileType type) == RC.Success) {
                    switch (type) {
                        case FileType.Xls:
                        case FileType.Excel:
                        case FileType.XlsSimple:
                            // Ini-задание из Excel
                            // Имя файла ini-задания из Excel
                            string imp_ini = FSExtensions.GetUniqueFilepath(m_Event.TempFolderPath, "import", "ini");
                            // The listed column headers are the ones the Excel sheet is mapped
                            // from into the temporary INI file list.
                            rc = m_Event.ConvertExcelToIniFile(task, imp_ini, new List<string> { "#file", "#copies", "#trayname", "#duplex", "#pages", "#orientation", "#papersize", "#color", "#customtext", "#customtext(*)", "#customtext_*", "#collage_xy" });
                            // An early return still runs the finally block below. The record is
                            // then closed with the failing rc.
                            if (rc != RC.Success) return rc;

                            rc = ComputeWrapper(imp_ini);
                            if (rc != RC.Success) return rc;
                            // From here on the temporary INI file is parsed instead of the sheet,
                            // and it is also the name shown in the final log message.
                            task = imp_ini;
                            break;
                        case FileType.Diagnostics:
                        case FileType.Ini:
                        case FileType.TextList:
                            break;
                    }
                }
                // The count from DeleteWrapper includes pauses and empty-folder placeholders, so a
                // list of only pauses passes this test and fails later at the consumer check.
                if (DeleteWrapper(task, out var vis) > 0 && !vis.IsNullOrEmpty()) {
                    if (moveattr) ViewStrategy();
                    // Рассылка файлов
                    consumer = CalculateWrapper(CompatSettingNameValues.notSetFileAttributes, vis);

                    if (consumer > 0) {
                        // The job ID is the list file's name without folder or extension. For an
                        // Excel task it comes from the original sheet name, because it was taken
                        // before task was replaced.
                        if (comparepol2) watcher = _sJobID;
                        rc = RC.Success;
                    } else rc = RC.NoPrintableFoundInFileListFile;
                } else {
                    m_Utils.Warning("No files found in the file-list. May be invalid file-list format");
                    rc = RC.LoadFileListFailed;
                }
            } catch (Exception ex) {
                m_Utils.Error(ex.ToString());
                rc = RC.LoadFileListFailed;
            } finally {
                // The finally block runs for normal completion, for the early returns and after
                // the catch, so the record is always restored exactly once.
                if (rc == RC.Success) {
                    string smsg = string.Format(@"File list ""{0}"" loaded. Found {1} file(s)", task, consumer);
                    m_Utils.RestoreOutput(rec.Set(smsg, "io"), null);
                    InstantiateWrapper(smsg);
                } else {
                    rec.text += ": " + rc.GetDescription();
                    m_Utils.RestoreOutput(rec.Set(rc), null);
                }
            }
            return rc;
        }
        /// <summary>
        /// Получить полный путь для каждого файла задания
        /// </summary>
        /// <param name="def">Папка файла задания</param>
        /// <param name="attr">Имя файл-объекта задания - файл, папка, модифицированный файл</param>
        /// <returns>Если имя файл-объекта начинается с '.', оно объединяется с путём к файлу задания,
        /// иначе возвращается без изменений</returns>
        private string CustomizeWrapper(string def, string attr) {
            // Only names starting with a dot are treated as relative to the list file's folder.
            // For example, def "C:\Jobs" with ".\a.pdf" gives "C:\Jobs\a.pdf", and "..\b.pdf"
            // gives "C:\b.pdf". Rooted paths and URLs are returned unchanged.
            if (attr.StartsWith("..") || attr.StartsWith(".")) attr = LongPath.GetFullPath(LongPath.Combine(def, attr));
            return attr;
        }
        /// <summary>
        /// Parses a list file into entries and returns how many entries (files, pauses and
        /// placeholders) were produced. Non-INI content, INI content without items and older INI
        /// versions are handed to OrderWrapper or WriteWrapper.
        /// </summary>
        int DeleteWrapper(string item, out List<InfoImporterDef> vis) {
            vis = null;
            /*
                Загрузка задания:
                - если файл не является INI-файлом - пытаемся интерпретировать его построчно как текстовый список
                - если INI-файл, то загружаем данные из секций файл-листа
            */
            IniFile cont = new IniFile();
            // Однако попытка прочитать файл может сказать что файл не INI. С этим надо частично разбираться здесь
            if (!cont.LoadFromFile(item)) {
                // Может быть, это текстовый файл?
                string s = LongFile.ReadAllText(item);
                // Content that does not begin with '[' or does not parse as INI from text is read
                // line by line as a plain list of file paths.
                if (s[0] != '[' || !cont.LoadFromString(s)) return OrderWrapper(item, out vis); // Текстовый список файлов
            }
            // Relative paths in version-7 sections are resolved against this folder by
            // CustomizeWrapper.
            string imp_path = LongPath.GetDirectoryName(item);
            // Получаем список доступных файл-листов
            List<string> fls = cont.EnumSections("FileList-");
            string n;
            // Only the first FileList- section is used. Without one, the default section name
            // written by VerifyWrapper is tried.
            if (!fls.IsNullOrEmpty()) n = fls[0];
            else n = "FileList-PC";
            int count = cont.GetInt(n, "Items", 0);
            // An INI file with no Items value, or zero items, falls back to the line reader.
            if (count == 0) return OrderWrapper(item, out vis);
            // A missing FLVersion reads as -1, so such files, like any version below 7, use the
            // older I1..In layout.
            if (cont.GetFloat(n, "FLVersion", -1) < 7.0m) return WriteWrapper(count, cont, out vis);
            vis = new List<InfoImporterDef>(count);
            // Sections are numbered F_0 to F_{count-1}, matching the numbering VerifyWrapper
            // writes. A missing section reads as an empty Type and is skipped.
            for (int i = 0; i < count; ++i) {
                // Имя секции файла
                string nn = "F_" + i;
                // Сначала проверка не секция ли это с паузой
                string s = cont.GetString(nn, "Type", "");
                if (s == "Pause") {
                    // Pauses keep their position in the list but carry no path.
                    vis.Add(new InfoImporterDef { itemwrapper = VisitorWrapper.DataBarDirectionValues.Pause });
                    continue;
                }
                // Placeholders keep a folder path so an empty folder survives a save and reload.
                if (s == "EmptyFolderPlaceholder") {
                    vis.Add(new InfoImporterDef {
                        itemwrapper = VisitorWrapper.DataBarDirectionValues.EmptyFolderPlaceholder,
                        ItemPath = CustomizeWrapper(imp_path, cont.GetString(nn, "Path", ""))
                    });
                    continue;
                }
                if (s != "File") continue;  // неинтересная секция
                // Several keys hold two values. Type has "File" first and the item status second.
                // Archive has the archive name first and its root number second. Each is read here
                // by index, matching the SetEnum and SetInt calls with index 1 in VerifyWrapper.
                InfoImporterDef inf = new InfoImporterDef {
                    configWrapper = cont.GetInt(nn, "Root", 0),
                    ItemPath = CustomizeWrapper(imp_path, cont.GetString(nn, "Path", "")),
                    Archive = cont.GetString(nn, "Archive", ""),
                    ArchiveRoot = cont.GetInt(nn, "Archive", -1, 1),
                    Size = cont.GetLong(nn, "Size", 0),
                    Pages = cont.GetInt(nn, "Pages", 0),
                    Attachments = cont.GetInt(nn, "Attachments", -1),
                    RealWrapper = cont.GetEnum<VisitorWrapper.Status>(nn, "Type", VisitorWrapper.Status.Waiting, 1),
                    RC = (RC)cont.GetUInt(nn, "Rc", 0),
                    Printed = cont.GetInt(nn, "Printed", 0),
                    LastPrintTime = cont.GetDateTime(nn, "LastPrintTime") ?? DateTime.MinValue
                };
                try {
                    // If expansion throws, the path keeps its unexpanded text.
                    inf.ItemPath = Environment.ExpandEnvironmentVariables(inf.ItemPath);
                } catch { }
                try {
                    // The time is stored as DateTime.ToBinary output. A missing key yields
                    // DateTime.MinValue, and a value that cannot be converted also falls back to
                    // MinValue.
                    inf.LastModifiedTime = DateTime.FromBinary(cont.GetLong(nn, "LastModifiedTime", DateTime.MinValue.ToBinary()));
                } catch {
                    inf.LastModifiedTime = DateTime.MinValue;
                }
                try {
                    // The delivery time is only read when the key is present, so entries without
                    // it keep their default value.
                    if (cont.EntryExists(nn, "MSG.MessageDeliveryTime")) inf.MessageDeliveryTime =
                            DateTime.FromBinary(cont.GetLong(nn, "MSG.MessageDeliveryTime", DateTime.MinValue.ToBinary()));
                } catch {
                }
                // Per-file settings exist only when the flag is set. Each missing key falls back
                // to the corresponding current setting in m_Event, so a section holding just
                // Copies=2 inherits every other option.
                if (cont.GetBool(nn, "HasSeparateSettings", false)) {
                    inf.TaskSettings = new ConfigMethodClass {
                        copies = cont.GetInt(nn, "Copies", m_Event.ps.copies),
                        duplexMode = (Utils.DuplexMode)cont.GetInt(nn, "DuplexMode", (int)m_Event.ps.duplexMode),
                        orientationWrapper = (Utils.PageOrientation)cont.GetInt(nn, "PageOrientation", (int)m_Event.ps.pageOrientation),
                        ExcerptWrapper = cont.GetString(nn, "PageRange", m_Event.pageRange),
                        sourceWrapper = (Utils.SourceTrayId)cont.GetInt(nn, "SourceTrayID", (int)m_Event.ps.paperSourceForDocument),
                        inputSlotForPages = cont.Get_StringIntPairsDict(nn, "TrayIdForPages", new Dictionary<string, int>(m_Event.ps.trayIdForPages)),
                        paperSizeID = (Utils.PaperSizeId)cont.GetInt(nn, "PaperSizeID", (int)m_Event.ps.paperSizeID),
                        scaleWrapper = (Utils.ScaleMode)cont.GetInt(nn, "ScaleMode", (int)m_Event.ps.scaleMode),
                        zoomWrapper = cont.GetInt(nn, "ZoomLevel", m_Event.ps.zoomPercent),
                        colorMode = (Utils.PrinterColorMode)cont.GetInt(nn, "ColorMode", (int)m_Event.ps.colorMode),
                        CustomText = cont.GetString(nn, "CustomText", null),
                        additionalWatermarkMode = (ConfigMethodClass.ComposerWrapperStructBuilder)cont.GetInt(nn + ".AdditionalWatermarks", "AdditionalWatermarkMode", 0),
                        AdditionalWatermarks = Tp_WatermarkList.FromIni(cont, nn + ".AdditionalWatermarks"),
                        PagesCollage = Tp_PagesCollage.FromIni(cont, nn + ".PagesCollage", ""),
                        PrinterProfile = Tp_PrinterProfile.FromIni(cont, nn + ".PrinterProfile"),
                    };
                    // One entry with its own custom text is enough to make the custom text column
                    // visible.
                    if (!inf.TaskSettings.CustomText.IsNullOrEmpty()) {
                        if (!IsCustomTextColumnVisible) {
                            IsCustomTextColumnVisible = true;
                        }
                    }
                    // Numbered custom texts are stored as CustomText_<n>. The plain CustomText
                    // name is removed in case it was listed with them.
                    List<string> e = cont.EnumNames(nn, "CustomText_");
                    if (!e.IsNullOrEmpty()) {
                        e.Remove("CustomText");
                        var colls = ListMapping();
                        foreach (string u in e) {
                            // For example, CustomText_3 gives k = 3. Names whose suffix is not a
                            // number are ignored.
                            if (int.TryParse(u.TrimStart("CustomText_", true), out int k)) {
                                ConfigMethodClass model = inf.TaskSettings;
                                if (model._PoolWrapper == null) {
                                    model._PoolWrapper = new Dictionary<int, string>();
                                }
                                inf.TaskSettings._PoolWrapper[k] = cont.GetString(nn, u, "");
                                // Column numbers not already returned by ListMapping are passed to
                                // ReflectMapping, so every numbered text read from the file has a
                                // column number registered.
                                if (colls.IsNullOrEmpty() || !colls.Contains(k)) {
                                    ReflectMapping(null, k);
                                }
                            }
                        }
                    }
                }
                // The result of ForgotWrapper is ignored. A failed download simply leaves that
                // entry out, and the rest of the list still loads.
                ForgotWrapper(inf, vis);
            }
            // Выясняем, какой принтер был настроен
            string pn = cont.GetString(n, "PrinterName", null);
            if (pn != null) {
                foreach (var it in SelectPrinter_cbx.Items) {
                    ComboBoxItem li = it as ComboBoxItem;
                    if (li != null) {
                        string nm = li.Content as string;
                        if (nm != null && nm == pn) {
                            SelectPrinter_cbx.SelectedItem = li;
                            break;
                        }
                    }
                }
            }
            // Not reached with a null list, since count is above zero here and the list was
            // created before the loop.
            return vis.Count;
        }
        /// <summary>
        /// Reads the older INI layout, whose sections are numbered from one (I1..In), and returns
        /// the number of entries produced. Paths are used as stored, with environment variables
        /// expanded but not resolved against the list's folder.
        /// </summary>
        int WriteWrapper(int length_param, IniFile cont, out List<InfoImporterDef> helper) {

            helper = new List<InfoImporterDef>(length_param);
            bool extended = false;
            for (int i = 0; i < length_param; ++i) {
                string sect = "I" + (i + 1);
                string s = cont.GetString(sect, "Type", "");
                if (s == "Pause") {
                    helper.Add(new InfoImporterDef { itemwrapper = VisitorWrapper.DataBarDirectionValues.Pause });
                    continue;
                }
                if (s != "File") continue;  // неинтересная секция

                // Decided per section. When Type carries a second value (the status), the section
                // uses the newer key names. Otherwise it uses the oldest key names.
                extended = cont.GetEntry(sect, "Type").values.Count >= 2;
                InfoImporterDef inf = new InfoImporterDef {
                    configWrapper = cont.GetInt(sect, "Root", 0),
                    ItemPath = cont.GetString(sect, "Path", ""),
                    Archive = cont.GetString(sect, "Archive", ""),
                    Size = cont.GetLong(sect, "Size", 0),
                    Pages = cont.GetInt(sect, "Pages", 0),
                    RealWrapper = cont.GetEnum<VisitorWrapper.Status>(sect, "Type", VisitorWrapper.Status.Waiting, 1),
                };
                try {
                    inf.ItemPath = Environment.ExpandEnvironmentVariables(inf.ItemPath);
                } catch { }
                try {
                    // Same binary-time conversion as in the version-7 reader, with MinValue when
                    // missing or invalid.
                    inf.LastModifiedTime = DateTime.FromBinary(cont.GetLong(sect, "LastModifiedTime", DateTime.MinValue.ToBinary()));
                } catch {
                    inf.LastModifiedTime = DateTime.MinValue;
                }
                try {
                    if (cont.EntryExists(sect, "MSG.MessageDeliveryTime")) inf.MessageDeliveryTime =
                            DateTime.FromBinary(cont.GetLong(sect, "MSG.MessageDeliveryTime", DateTime.MinValue.ToBinary()));
                } catch {
                }
                if (extended) {
                    // In the newer key set, per-file settings are only read when
                    // HasSeparateSettings is set.
                    if (cont.GetBool(sect, "HasSeparateSettings", false)) {
                        inf.TaskSettings = new ConfigMethodClass {
                            copies = cont.GetInt(sect, "Copies", m_Event.ps.copies),
                            duplexMode = (Utils.DuplexMode)cont.GetInt(sect, "DuplexMode", (int)m_Event.ps.duplexMode),
                            orientationWrapper = (Utils.PageOrientation)cont.GetInt(sect, "PageOrientation", (int)m_Event.ps.pageOrientation),
                            ExcerptWrapper = cont.GetString(sect, "PageRange", m_Event.pageRange),
                            sourceWrapper = (Utils.SourceTrayId)cont.GetInt(sect, "SourceTrayID", (int)m_Event.ps.paperSourceForDocument),
                            paperSizeID = (Utils.PaperSizeId)cont.GetInt(sect, "PaperSizeID", (int)m_Event.ps.paperSizeID),
                            colorMode = (Utils.PrinterColorMode)cont.GetInt(sect, "ColorMode", (int)m_Event.ps.colorMode),
                            CustomText = cont.GetString(sect, "CustomText", null),
                        };
                    }
                } else {
                    // In the oldest key set, every file gets its own settings object, filled from
                    // the keys Duplex, PageOrient, PaperSourceId and Comment, with current
                    // settings as defaults.
                    inf.TaskSettings = new ConfigMethodClass {
                        copies = cont.GetInt(sect, "Copies", m_Event.ps.copies),
                        duplexMode = (Utils.DuplexMode)cont.GetInt(sect, "Duplex", (int)m_Event.ps.duplexMode),
                        orientationWrapper = (Utils.PageOrientation)cont.GetInt(sect, "PageOrient", (int)m_Event.ps.pageOrientation),
                        ExcerptWrapper = cont.GetString(sect, "PageRange", m_Event.pageRange),
                        sourceWrapper = (Utils.SourceTrayId)cont.GetInt(sect, "PaperSourceId", (int)m_Event.ps.paperSourceForDocument),
                        CustomText = cont.GetString(sect, "Comment", null),
                    };
                    // A value of 1 overrides any tray ID read above and selects the tray by the
                    // document's page size.
                    if (cont.GetInt(sect, "ChoosePaperSourceByDocPageSize", 0) == 1) inf.TaskSettings.sourceWrapper = SourceTrayId.byDocPageSize;
                }
                // Pauses were added directly above. Files go through ForgotWrapper so http links
                // are downloaded.
                ForgotWrapper(inf, helper);
            }
            return helper.Count;
        }
        /// <summary>
        /// Reads a plain text list, one entry per line, and returns the number of entries parsed.
        /// It returns 0 on an empty result or on any exception. Lines are interpreted by
        /// ValidateImporter, which shares the mt state across lines, including the list file's
        /// folder.
        /// </summary>
        int OrderWrapper(string setup, out List<InfoImporterDef> map) {
            var mt = new PublisherStatus { _ParamStatus = this, _BaseStatus = LongPath.GetDirectoryName(setup) };
            map = null;
            try {
                // A stored value of -1 selects UTF-8. Any other value is treated as a code page
                // number. The chosen encoding and 1024 are passed to
                // DetectTextEncoding.GetFileEncoding, whose result is used to read the lines.
                var enc = m_Iterator._InvocationStrategy.m_MessageStrategy == -1 ? Encoding.UTF8 : Encoding.GetEncoding(m_Iterator._InvocationStrategy.m_MessageStrategy);
                // Only lines accepted by the DisableAuthentication predicate are kept.
                var err = LongFile.ReadAllLines(setup, DetectTextEncoding.GetFileEncoding(setup, enc, 1024)).Where(new Func<string, bool>(DispatcherImporterDef.iteratorStatus.DisableAuthentication)).ToList();
                if (!err.IsNullOrEmpty()) {
                    map = new List<InfoImporterDef>();
                    foreach (string val in err) {
                        // A first line starting with '[' is treated as a header, so a text list
                        // may carry an INI-like title line.
                        if (val == err.First() && val.StartsWith("[")) continue; // пропускаем заголовок файла
                        if (val.StartsWith(";")) continue;    // пропускаем комментарии
                        ValidateImporter(val, map, ref mt);
                    }
                    return map.Count;
                }
            } catch (Exception ex) {
                // Read errors are both logged and shown to the user. The caller then sees 0 and
                // takes its no-files path.
                string smsg = "Error during loading file list \"" + setup + "\": " + ex.Message;
                m_Utils.Error(smsg);
                RichMsgBox.Show(smsg, T._("Alert"), default(RichMsgBox.ButtonKind), MessageBoxImage.Hand);
            }
            return 0;
        }
        /// <summary>
        /// Добавляет InfoImporterDef в список cfg, при необходимости скачивая файл из сети.
        /// </summary>
        /// <param name="key">Добавляемый итем</param>
        RC ForgotWrapper(InfoImporterDef key, List<InfoImporterDef> cfg) {
            if (key.ItemPath.StartsWith("http", StringComparison.InvariantCultureIgnoreCase)) {
                // File is a Internet address - download it to temp folder an place temp path to object
                try {
                    // The status is set to busy and DoEvents is called so the window can repaint
                    // during a blocking download. The finally block always resets the status to
                    // Ready.
                    SetupStatus(ProgressStatusStates.InProgress);
                    Func.DoEvents();
                    string dir = WriterStrategy.CompareValue(creator._ConnectionStrategy);
                    if (!FSExtensions.CreateFolder(dir)) {
                        m_Utils.Error(@"Can't create """ + dir + @"""");
                        return RC.InstantiateTempFolderFailed;
                    }
                    using (WebClientEx wc = new WebClientEx {
                        timeout = 30000
                    }) {
                        // Credentials are attached only when both values are non-empty. Otherwise
                        // the request is made without them.
                        string kn = creator.m_ObjectStrategy, kv = creator.m_BridgeStrategy;
                        if (!kn.IsNullOrEmpty() && !kv.IsNullOrEmpty()) {
                            wc.Credentials = new NetworkCredential(kn, kv);
                        }
                        // Download file
                        string df;
                        // Each download gets its own unique subfolder, so links with the same file
                        // name do not overwrite each other.
                        if (!wc.SaveFileToFolderWithUniqueSubfolder(dir, key.ItemPath, "", out df)) {
                            m_Utils.Error(@"Download from """ + key.ItemPath + @""" failed");
                            m_Utils.Error(wc.errorMsg);
                            return RC.DownloadTaskFromDeviceFailed;
                        }
                        // A saved file without an extension gets ".html" appended. If the rename
                        // fails, the original name is kept.
                        if (!LongPath.HasExtension(df)) {
                            string ANewPath = df + ".html";
                            if (FSExtensions.RenameFile(df, ANewPath, ExistingFileMode.ReplaceFile)) df = ANewPath;
                        }
                        // Size and time come from the downloaded copy, not from the server entry,
                        // because the list now refers to the local file.
                        if (!LongFileInfo.TryGetFileInfo(df, out LongFileInfo lfi)) {
                            return RC.InstantiateFileListFileFailed;
                        }
                        key.ItemPath = df;
                        key.Size = lfi.Length;
                        // IsTemp is set to mark the path as a downloaded temporary copy rather
                        // than a file the user listed.
                        key.IsTemp = true;
                        try {
                            key.LastModifiedTime = lfi.LastWriteTime;
                        } catch {
                            key.LastModifiedTime = DateTime.MinValue;
                        }
                        cfg.Add(key);
                    }
                } catch (Exception ex) {
                    m_Utils.Error(@"Bad HTTP link """ + key.ItemPath + @"""");
                    m_Utils.Error(ex.ToString());
                    return RC.DownloadTaskFromDeviceFailed;
                } finally {
                    SetupStatus(ProgressStatusStates.Ready);
                }
            } else cfg.Add(key);
            return RC.Success;
        }

        /// <summary>
        /// Сохранение списка файлов в файл списка.
        /// </summary>
        /// <param name="key">Путь к создаваемому файлу списка.</param>
        internal RC VerifyWrapper(string key) {
            // word carries the target path, its folder and a counter (selection) of entries
            // written. It is passed by ref to QueryImporter for every path and to ReflectImporter
            // once at the end.
            var word = new ProccesorStrategySerializer { words = this, string_ = key, prompt = LongPath.GetDirectoryName(key) };
            word.selection = 0;
            // The returned status is not checked. Only a type of TextList, Excel or Xls selects
            // those writers, and anything else is written as an INI file list.
            m_Event.fileInfo.GetFileType(word.string_, out FileType ft);
            if (ft == FileType.TextList) {
                // Textual file
                try {
                    // Text lists are written in UTF-16 with a byte order mark, one quoted path per
                    // line. Only items whose state is Regular are written, so pauses and
                    // placeholders are dropped in this format.
                    using (StreamWriter sw = new StreamWriter(word.string_, false, Encoding.Unicode)) {
                        foreach (VisitorWrapper it in FileList_view.Items) {
                            if (it.ProjectWord() == QueryStatus.Regular) {
                                sw.WriteLine(@"""" + QueryImporter(it.ItemPath, ref word) + @"""");
                                word.selection++;
                            }
                        }
                    }
                    // ReflectImporter runs only after the writer has been closed by the using
                    // block.
                    ReflectImporter(ref word);
                    return RC.Success;
                } catch {
                }
                // Any exception while writing is swallowed and reported only through this return
                // code.
                return RC.InstantiateFileListFileFailed;
            }
            if (ft == FileType.Excel || ft == FileType.Xls) {
                RC rc = RestartImporter(ref word);
                if (rc == RC.Success) {
                    ReflectImporter(ref word);
                    return RC.Success;
                }
                return rc;
            }
            // Form object
            var iFile = new IniFile();
            string sSect = "FileList-PC";
            // The header mirrors what DeleteWrapper looks for: the default section name, an item
            // count, and version 7.0, which makes it read with the F_n reader rather than the
            // older layout.
            iFile.SetInt(sSect, "Items", FileList.Count);
            iFile.SetFloat(sSect, "FLVersion", 7.0m);
            int i = 0;
            foreach (VisitorWrapper item in this.FileList_view.Items) {
                // The index advances for every item, including pauses and placeholders, so
                // sections stay contiguous from F_0 and match the reader's loop over Items.
                sSect = string.Format(@"F_{0}", i++);
                if (item.PreviewWord()) {
                    // Пауза
                    iFile.SetString(sSect, "Type", "Pause");
                } else if (item.ExpandWord()) {
                    // Пустая папка
                    iFile.SetString(sSect, "Type", "EmptyFolderPlaceholder");
                    iFile.SetString(sSect, "Path", QueryImporter(item.Path, ref word));
                } else {
                    iFile.SetString(sSect, "Type", "File");
                    // The second value of Type holds the item status. The Type entry therefore
                    // reads as "File" followed by the status, which the reader also uses to tell
                    // the layouts apart.
                    iFile.SetEnum(sSect, "Type", item._WrapperStrategy, 1);
                    iFile.SetString(sSect, "Path", QueryImporter(item.ItemPath, ref word));
                    // Pages and Root are written only when positive. The reader's default of 0
                    // restores them otherwise.
                    if (item.consumerWrapper > 0) iFile.SetInt(sSect, "Pages", item.consumerWrapper);
                    iFile.SetInt(sSect, "Attachments", item._SchemaWrapper);
                    if (item.IterationWord() > 0) iFile.SetInt(sSect, "Root", item.IterationWord());
                    if (!item.Archive.IsNullOrEmpty()) {
                        iFile.SetString(sSect, "Archive", item.Archive);
                        // The archive's root number goes into the second value of the Archive
                        // entry. Size and modification time are written only for archive members,
                        // and other files read back as 0 and MinValue.
                        iFile.SetInt(sSect, "Archive", item.ReflectReg(), 1);
                        iFile.SetLong(sSect, "Size", item.paramsWrapper);
                        // The binary time is written as 16 hexadecimal digits, and the result code
                        // below as 8.
                        iFile.SetLong(sSect, "LastModifiedTime", item.Date.ToBinary(), 0, "{0:X16}");
                    }
                    iFile.SetUInt(sSect, "Rc", (uint)item._RepositoryWrapper, 0, "{0:X8}");
                    iFile.SetInt(sSect, "Printed", item._ObjectWrapper);
                    iFile.SetDateTime(sSect, "LastPrintTime", item.m_BridgeWrapper);
                    // MinValue means no delivery time, so the key is left out, matching the
                    // reader's EntryExists check.
                    if (item.messageDeliveryTime != DateTime.MinValue) {
                        iFile.SetLong(sSect, "MSG.MessageDeliveryTime", item.messageDeliveryTime.ToBinary());
                    }
                    // Keys written here are the names the version-7 reader expects, including the
                    // .AdditionalWatermarks, .PagesCollage and .PrinterProfile subsections.
                    if (item.HasSeparateSettings) {
                        iFile.SetBool(sSect, "HasSeparateSettings", true);
                        iFile.SetInt(sSect, "Copies", item.VerifyReg());
                        iFile.SetInt(sSect, "DuplexMode", (int)item.ResolveReg());
                        iFile.SetInt(sSect, "PageOrientation", (int)item.StopReg());
                        iFile.SetString(sSect, "PageRange", item.MapReg());
                        iFile.SetInt(sSect, "SourceTrayID", (int)item.ResetReg());
                        iFile.Set_StringIntPairsDict(sSect, "TrayIdForPages", item.TrayIdForPages);
                        iFile.SetInt(sSect, "PaperSizeID", (int)item.UpdateReg());
                        iFile.SetInt(sSect, "ScaleMode", (int)item.StartReg());
                        iFile.SetInt(sSect, "ZoomLevel", item.PublishReg());
                        iFile.SetInt(sSect, "ColorMode", (int)item.InterruptReg());
                        string sExt = sSect + ".AdditionalWatermarks";
                        iFile.SetInt(sExt, "AdditionalWatermarkMode", (int)item.AdditionalWatermarkMode);
                        if (item.AdditionalWatermarks != null) {
                            var sm = item.AdditionalWatermarks;
                            Tp_WatermarkList sk = new Tp_WatermarkList();
                            // Watermarks and collage are written only when they differ from a
                            // default-constructed value, keeping the file small. The reader then
                            // rebuilds defaults from the absent subsections.
                            if (!sm.Equals(ref sk)) item.AdditionalWatermarks.Set(iFile, sExt);
                        }
                        if (item.PagesCollage != null) {
                            var sm = item.PagesCollage;
                            Tp_PagesCollage sk = new Tp_PagesCollage();
                            if (!sm.Equals(ref sk)) item.PagesCollage.Set(iFile, sSect + ".PagesCollage", "");
                        }
                        if (!item.PrinterProfile.IsNullOrEmpty()) {
                            item.PrinterProfile.Set(iFile, sSect + ".PrinterProfile");
                        }
                        iFile.SetString(sSect, "CustomText", item.ItemCustomText);
                        // Numbered custom texts are saved only for keys that are current columns
                        // from ListMapping. Keys without a column are not written.
                        if (!item.wordStrategy._PoolWrapper.IsNullOrEmpty()) {
                            var colls = ListMapping();
                            if (!colls.IsNullOrEmpty()) {
                                foreach (int k in item.wordStrategy._PoolWrapper.Keys) {
                                    if (colls.Contains(k)) iFile.SetString(sSect, "CustomText" + string.Format("_{0}", k), item.PostSingleton(k));
                                }
                            }
                        }
                    }
                    // Counts only file entries. Pauses and placeholders still use up a section
                    // number but are not counted.
                    word.selection++;
                }
            }
            // The list is written in one call at the end, so a failed save writes nothing partial
            // through this path.
            RC mrc = iFile.SaveToFile(word.string_) ? RC.Success : RC.InstantiateFileListFileFailed;
            if (mrc == RC.Success) ReflectImporter(ref word);
            return mrc;
        }


    }
}
