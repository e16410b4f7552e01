/*
 * Loads and saves the window's list of print items in three formats: a versioned INI with F_n
 * sections, an older INI with In sections, and plain text with one path per line. DefineContainer
 * picks the reader. It falls back to CloneContainer when FLVersion is below 7.0 and to
 * FindContainer for non-INI or itemless files. Both INI readers pass file entries to
 * SelectContainer, which downloads http links to a temporary folder before adding them.
 * ReflectContainer writes the keys the current reader expects, or a quoted path list for .lst
 * targets, and calls ChangeModel only after a successful write.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;

using PrintConductor.Visitors;
using PrintConductor.Consumers;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Common;

namespace PrintConductor.Messages {
  public partial class TaskMessage : Window, INotifyPropertyChanged {
    /// <summary>
    /// Set to true here only when a loaded file carries non-empty custom text; loading never
    /// switches it back off.
    /// </summary>
    public bool IsCustomTextColumnVisible { get; set; }

    #region File list handling
    /// <summary>
    /// Returns the number of entries placed in col; col stays null when no reader builds a list.
    /// The path may first be replaced via PushThread when the ContainerComparator reports
    /// modelComparator, and every later read uses the replaced path.
    /// </summary>
    int DefineContainer(string res, out List<FieldContainer> col) {
      col = null;

      var lyPath = new ContainerComparator(res);
      if (PushThread("OnLoadFileList", lyPath) && lyPath.modelComparator) res = lyPath.m_ComparatorComparator;

      var ini = new IniFile();
      // A file that neither loads as INI nor starts with '[' and parses from text is treated as a
      // plain path list.
      if (!ini.LoadFromFile(res)) { // not simple INI...
        var txt = LongFile.ReadAllText(res);
        if (txt[0] != '[' || !ini.LoadFromString(txt)) return FindContainer(res, out col);
      }

      var ppFlDir = LongPath.GetDirectoryName(res);

      // The first section named FileList-* is used; FileList-PC, the name ReflectContainer writes,
      // is the fallback.
      var proc = ini.EnumSections("FileList-");
      string sSec;
      if (!proc.IsNullOrEmpty()) sSec = proc[0];
      else sSec = "FileList-PC";

      var items = ini.GetInt(sSec, "Items", 0);
      // An INI with no Items count, or a count of zero, also goes to the plain-list reader.
      if (items == 0) return FindContainer(res, out col);

      //check version
      if (ini.GetFloat(sSec, "FLVersion", -1) < 7.0m) return CloneContainer(items, ini, out col);

      // Reaching here means FLVersion is at least 7.0; a missing FLVersion reads as -1 and was
      // sent to CloneContainer.
      col = new List<FieldContainer>(items);

      // Sections are zero-based, F_0 to F_{items-1}. A section whose Type is not Pause,
      // EmptyFolderPlaceholder or File is skipped, so the result can hold fewer than items
      // entries.
      for (int i = 0; i < items; i++) {
        string sfSec = string.Format("F_{0}", i);
        string sType = ini.GetString(sfSec, "Type");
        if (sType == "Pause") {
          col.Add(new FieldContainer { importerContainer = AccountContainer.PrincipalPermissionMode.Pause });
          continue;
        }
        else if (sType == "EmptyFolderPlaceholder") {
          col.Add(new FieldContainer { 
                      importerContainer = AccountContainer.PrincipalPermissionMode.EmptyFolderPlaceholder,
                      predicateContainer = SearchContainer(ppFlDir, ini.GetString(sfSec, "Path")),
          });
          continue;
        }
        else if (sType != "File") continue;

        // Type and Archive each hold more than one value. Index 1 of Type is the status and index
        // 1 of Archive an integer, matching the index-1 SetEnum and SetInt calls in
        // ReflectContainer.
        var lyFl = new FieldContainer {
          m_ContextContainer = ini.GetInt(sfSec, "Root"),
          predicateContainer = SearchContainer(ppFlDir, ini.GetString(sfSec, "Path")),
          regContainer = ini.GetString(sfSec, "Archive"),
          _TokenContainer = ini.GetInt(sfSec, "Archive", -1, 1),
          _StateContainer = ini.GetLong(sfSec, "Size"),
          interceptorContainer = ini.GetInt(sfSec, "Pages"),
          _CodeContainer = ini.GetInt(sfSec, "Attachments", -1),
          m_ComposerContainer = ini.GetEnum<AccountContainer.Status>(sfSec, "Type", AccountContainer.Status.Waiting, 1),
          _RecordContainer = (Utils.RC)ini.GetUInt(sfSec, "Rc"),
          helperContainer = ini.GetInt(sfSec, "Printed"),
          _InstanceContainer = ini.GetDateTime(sfSec, "LastPrintTime").GetValueOrDefault()
        };

        // If expansion throws, the path stays as read.
        try {
          lyFl.predicateContainer = Environment.ExpandEnvironmentVariables(lyFl.predicateContainer);
        }
        catch { }

        // The time is stored as DateTime.ToBinary. A missing key yields MinValue, and a value
        // FromBinary rejects also falls back to MinValue.
        try { lyFl.roleContainer = DateTime.FromBinary(ini.GetLong(sfSec, "LastModifiedTime", DateTime.MinValue.ToBinary())); }
        catch { lyFl.roleContainer = DateTime.MinValue; }

        // Read only when present, so the field keeps its default for files saved without a
        // delivery time; ReflectContainer omits it when it equals MinValue.
        try { if (ini.EntryExists(sfSec, "MSG.MessageDeliveryTime")) lyFl.invocationContainer = DateTime.FromBinary(ini.GetLong(sfSec, "MSG.MessageDeliveryTime", DateTime.MinValue.ToBinary())); }
        catch { }

        // Each setting falls back to the task's current print settings when its key is missing, so
        // a section holding only some keys inherits the rest.
        if (ini.GetBool(sfSec, "HasSeparateSettings")) {
          lyFl.statusContainer = new Dictionaries.CustomerContainerDic() {
            reponseContainer = ini.GetInt(sfSec, "Copies", m_Object.ps.copies),
            visitorContainer = (DuplexMode)ini.GetInt(sfSec, "DuplexMode", (int)m_Object.ps.duplexMode),
            m_RuleContainer = (PageOrientation)ini.GetInt(sfSec, "PageOrientation", (int)m_Object.ps.pageOrientation),
            m_ClassContainer = ini.GetString(sfSec, "PageRange", ((TaskInvoker)m_Object).pageRange),
            m_DatabaseContainer = (SourceTrayId)ini.GetInt(sfSec, "SourceTrayID", (int)m_Object.ps.paperSourceForDocument),
            clientContainer = ini.Get_StringIntPairsDict(sfSec, "TrayIdForPages", new Dictionary<string, int>(m_Object.ps.trayIdForPages)),
            mapperContainer = (PaperSizeId)ini.GetInt(sfSec, "PaperSizeID", (int)m_Object.ps.paperSizeID),
            _AttributeContainer = (ScaleMode)ini.GetInt(sfSec, "ScaleMode", (int)m_Object.ps.scaleMode),
            m_ValueContainer = ini.GetInt(sfSec, "ZoomLevel", m_Object.ps.zoomPercent),
            _DecoratorContainer = (PrinterColorMode)ini.GetInt(sfSec, "ColorMode", (int)m_Object.ps.colorMode),
            m_IdentifierContainer = ini.GetString(sfSec, "CustomText", null),
            _ServiceContainer = Tp_PagesCollage.FromIni(ini, sfSec + ".PagesCollage", ""),
            m_MerchantContainer = Tp_PrinterProfile.FromIni(ini, sfSec + ".PrinterProfile"),
          };

          if (!lyFl.statusContainer.m_IdentifierContainer.IsNullOrEmpty() && !IsCustomTextColumnVisible) IsCustomTextColumnVisible = true;

          // Indexed texts live under CustomText_N keys. For example, CustomText_3 trims to 3 and
          // is stored at key 3. The bare CustomText name is removed, so only suffixed names are
          // parsed.
          var ppEntries = ini.EnumNames(sfSec, "CustomText_");
          if (!ppEntries.IsNullOrEmpty()) {
            ppEntries.Remove("CustomText");
            var idx = ConnectThread();
            foreach (var ppEntry in ppEntries) {
              int nEIdx;
              if (int.TryParse(ppEntry.TrimStart("CustomText_", true, StringComparison.OrdinalIgnoreCase), out nEIdx)) {
                var comp = lyFl.statusContainer;
                if (comp.iteratorContainer == null) comp.iteratorContainer = new Dictionary<int, string>();
                lyFl.statusContainer.iteratorContainer[nEIdx] = ini.GetString(sfSec, ppEntry);

                // An index missing from the list returned by ConnectThread is passed to
                // CancelThread; an empty list sends every parsed index there.
                if (idx.IsNullOrEmpty() || !idx.Contains(nEIdx)) CancelThread(null, nEIdx);
              }
            }
          }
        }

        // For an http path this downloads the file and drops the entry if that fails; the returned
        // code is ignored here.
        SelectContainer(lyFl, col);
      } //for

      // The saved printer is selected only if a combo box item's text matches it exactly;
      // otherwise the current selection stays.
      var printerName = ini.GetString(sSec, "PrinterName", null);
      if (printerName != null) {
        foreach (var item in SelectPrinter_cbx.Items) {
          var cbi = item as ComboBoxItem;
          if (cbi == null) continue;
          var s = cbi.Content as string;
          if (s != null && s == printerName) {
            SelectPrinter_cbx.SelectedItem = cbi;
            break;
          }
        }
      }

      return col.Count;
    }

    /// <summary>
    /// Reads the pre-7.0 layout, whose item sections are one-based: item 0 is I1, item 1 is I2.
    /// Returns the number of entries added to tag.
    /// </summary>
    int CloneContainer(int configHigh, IniFile cfg, out List<FieldContainer> tag) {
      tag = new List<FieldContainer>(configHigh);
      bool hasExtSets = false;

      for (int i = 0; i < configHigh; i++) {
        string sfSec = string.Format("I{0}", i + 1);
        string sType = cfg.GetString(sfSec, "Type");
        if (sType == "Pause") {
          tag.Add(new FieldContainer { importerContainer = AccountContainer.PrincipalPermissionMode.Pause });
          continue;
        }
        else if (sType != "File") continue;

        // A second value on the Type key marks an entry written with a status and the newer
        // setting names. This is decided per section, not once per file.
        hasExtSets = cfg.GetEntry(sfSec, "Type").values.Count >= 2;

        // Unlike the current reader, this does not resolve the path against the list's directory,
        // and it does not read attachments, printed count or last print time.
        var lyFl = new FieldContainer {
          m_ContextContainer = cfg.GetInt(sfSec, "Root"),
          predicateContainer = cfg.GetString(sfSec, "Path"),
          regContainer = cfg.GetString(sfSec, "Archive"),
          _StateContainer = cfg.GetLong(sfSec, "Size"),
          interceptorContainer = cfg.GetInt(sfSec, "Pages"),
          m_ComposerContainer = cfg.GetEnum<AccountContainer.Status>(sfSec, "Type", AccountContainer.Status.Waiting, 1)
        };

        try {
          lyFl.predicateContainer = Environment.ExpandEnvironmentVariables(lyFl.predicateContainer);
        }
        catch { }

        try { lyFl.roleContainer = DateTime.FromBinary(cfg.GetLong(sfSec, "LastModifiedTime", DateTime.MinValue.ToBinary())); }
        catch { lyFl.roleContainer = DateTime.MinValue; }

        try { if (cfg.EntryExists(sfSec, "MSG.MessageDeliveryTime")) lyFl.invocationContainer = DateTime.FromBinary(cfg.GetLong(sfSec, "MSG.MessageDeliveryTime", DateTime.MinValue.ToBinary())); }
        catch { }

        // Newer entries get separate settings only when HasSeparateSettings is set. Tray-per-page,
        // scale, zoom, collage and profile keys are not read in this layout.
        if (hasExtSets) {
          if (cfg.GetBool(sfSec, "HasSeparateSettings")) {
            lyFl.statusContainer = new Dictionaries.CustomerContainerDic() {
              reponseContainer = cfg.GetInt(sfSec, "Copies", m_Object.ps.copies),
              visitorContainer = (DuplexMode)cfg.GetInt(sfSec, "DuplexMode", (int)m_Object.ps.duplexMode),
              m_RuleContainer = (PageOrientation)cfg.GetInt(sfSec, "PageOrientation", (int)m_Object.ps.pageOrientation),
              m_ClassContainer = cfg.GetString(sfSec, "PageRange", ((TaskInvoker)m_Object).pageRange),
              m_DatabaseContainer = (SourceTrayId)cfg.GetInt(sfSec, "SourceTrayID", (int)m_Object.ps.paperSourceForDocument),
              mapperContainer = (PaperSizeId)cfg.GetInt(sfSec, "PaperSizeID", (int)m_Object.ps.paperSizeID),
              _DecoratorContainer = (PrinterColorMode)cfg.GetInt(sfSec, "ColorMode", (int)m_Object.ps.colorMode),
              m_IdentifierContainer = cfg.GetString(sfSec, "CustomText", null),
            };
          }
        }
        else {
          // Oldest entries always get separate settings, read from the earlier key names Duplex,
          // PageOrient, PaperSourceId and Comment. A ChoosePaperSourceByDocPageSize value of 1
          // then overrides the tray with ByDocPageSize.
          lyFl.statusContainer = new Dictionaries.CustomerContainerDic() {
            reponseContainer = cfg.GetInt(sfSec, "Copies", m_Object.ps.copies),
            visitorContainer = (DuplexMode)cfg.GetInt(sfSec, "Duplex", (int)m_Object.ps.duplexMode),
            m_RuleContainer = (PageOrientation)cfg.GetInt(sfSec, "PageOrient", (int)m_Object.ps.pageOrientation),
            m_ClassContainer = cfg.GetString(sfSec, "PageRange", ((TaskInvoker)m_Object).pageRange),
            m_DatabaseContainer = (SourceTrayId)cfg.GetInt(sfSec, "PaperSourceId", (int)m_Object.ps.paperSourceForDocument),
            m_IdentifierContainer = cfg.GetString(sfSec, "Comment", null),
          };

          //For backwards compatibility only
          if (cfg.GetInt(sfSec, "ChoosePaperSourceByDocPageSize", 0) == 1) lyFl.statusContainer.m_DatabaseContainer = SourceTrayId.ByDocPageSize;
        }

        SelectContainer(lyFl, tag);
      }  //for

      return tag.Count;
    }

    /// <summary>
    /// Reads a plain list with one entry per non-blank line, passing each line to AddModel with a
    /// shared ProccesorWatcher whose m_AttrWatcher is the list's directory. Returns 0 with reg null
    /// for an empty file. It also returns 0 after a logged and displayed error, and reg may then
    /// already hold entries.
    /// </summary>
    int FindContainer(string def, out List<FieldContainer> reg) {
      var lyDir = new ProccesorWatcher {
        parameterWatcher = this
      };
      reg = null;

      lyDir.m_AttrWatcher = LongPath.GetDirectoryName(def);

      try {
        // A parserComparator of -1 means UTF-8; any other value is used as a code page. The result
        // is passed to DetectTextEncoding.GetFileEncoding, whose answer decides what ReadAllLines
        // uses.
        Encoding enc = _Dispatcher.m_RoleComparator.parserComparator == -1 ? Encoding.UTF8 : Encoding.GetEncoding(_Dispatcher.m_RoleComparator.parserComparator);

        var lines = LongFile.ReadAllLines(def, DetectTextEncoding.GetFileEncoding(def, enc)).Where((a) => !string.IsNullOrWhiteSpace(a)).ToList();
        if (!lines.IsNullOrEmpty()) {
          reg = new List<FieldContainer>();

          foreach (var line in lines) {
            // A leading bracketed line is a .lst header and is skipped. The check compares text,
            // so any later line equal to that header is skipped too.
            if (line == lines.First() && line.StartsWith("[")) continue;  // .lst
            if (line.StartsWith(";")) continue;  // comment
            AddModel(line, reg, ref lyDir);
          }


          return reg.Count;
        }
      }
      catch (Exception ex) {
        string msg = "Error during loading file list \"" + def + "\": " + ex.Message;

        config.Error(msg);
        RichMsgBox.Show(msg, T._("Alert"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Hand);
      }

      return 0;
    }

    /// <summary>
    /// When the path does not start with http (checked case-insensitively, so https also matches),
    /// init is added to cust and 0 returned. For links, the file is downloaded and init is
    /// rewritten to point at the local copy; on any failure init is not added and an RC error is
    /// returned.
    /// </summary>
    RC SelectContainer(FieldContainer init, List<FieldContainer> cust) {
      if (!init.predicateContainer.StartsWith("http", StringComparison.InvariantCultureIgnoreCase)) {
        cust.Add(init);

        return 0;  //All OK
      }

      //---------------------------------------------------------------------

      try {
        // The finally block always undoes the wait state set here, including on the early returns
        // below. DoEvents runs before the blocking download.
        PrintWatcher(StructModelVisitor.Wait);
        Func.DoEvents();

        var tmpDir = HelperComparator.DefineUtils(m_Facade._FactoryComparator);

        if (!tmpDir.CreateFolder()) {
          config.Error("Can't create \"" + tmpDir + "\"");
          return RC.SpoolDirError;
        }

        // The timeout is 30 * 1000 = 30000. Credentials are attached only when both user and
        // password are non-empty.
        using (var wc = new WebClientEx() { timeout = 30 * 1000 }) {
          var tmpUser = m_Facade.m_ManagerComparator;
          var tmpPassword = m_Facade.methodComparator;
          if (!tmpUser.IsNullOrEmpty() && !tmpPassword.IsNullOrEmpty()) wc.Credentials = new System.Net.NetworkCredential(tmpUser, tmpPassword);

          string tmpFile;

          if (!wc.SaveFileToFolderWithUniqueSubfolder(tmpDir, init.predicateContainer, "", out tmpFile)) {
            config.Error("Download from \"" + init.predicateContainer + "\" failed");
            config.Error(wc.errorMsg);
            return RC.ReadGeneralError;
          }

          // A download without an extension is renamed with .html appended; if the rename fails,
          // the original name is kept.
          if (!LongPath.HasExtension(tmpFile)) {
            var newFile = tmpFile + ".html";
            if (tmpFile.RenameFile(newFile)) tmpFile = newFile;
          }

          LongFileInfo fi;
          if (!LongFileInfo.TryGetFileInfo(tmpFile, out fi)) return RC.NetworkError;

          // From here the entry refers to the local copy: path, size and m_DescriptorContainer are
          // updated, and the date comes from the file's last write time.
          init.predicateContainer = tmpFile;
          init._StateContainer = fi.Length;
          init.m_DescriptorContainer = true;

          try { init.roleContainer = fi.LastWriteTime; }
          catch { init.roleContainer = DateTime.MinValue; }

          cust.Add(init);
        }
      }
      catch (Exception ex) {
        config.Error("Bad HTTP link \"" + init.predicateContainer + "\"");
        config.Error(ex.ToString());
        return RC.ReadGeneralError;
      }
      finally {
        PrintWatcher(StructModelVisitor.AutomaticPop);
      }
      return 0;
    }

    /// <summary>
    /// Saves the current list to def in a format chosen by file type: .lst writes quoted paths,
    /// Errlst goes through VerifyModel, and anything else writes the FLVersion 7.0 INI.
    /// _ItemWatcher counts written file items, and ChangeModel runs only when the write succeeds.
    /// </summary>
    internal RC ReflectContainer(string def) {
      var lyPath = new RefModelVisitor {
        _InitializerWatcher = this,
        errorWatcher = def,
        callbackWatcher = LongPath.GetDirectoryName(def),
        _ItemWatcher = 0
      };

      FileType type;
      ((TaskInvoker)m_Object).fileInfo.GetFileType(lyPath.errorWatcher, out type, false);
      if (type == FileType.Lst) {
        try {
          // Encoding.Unicode writes UTF-16. Only items whose RegisterException returns 0 are
          // written, each path wrapped in double quotes.
          using (StreamWriter sw = new StreamWriter(lyPath.errorWatcher, false, Encoding.Unicode)) {
            foreach (AccountContainer afl in FileList_view.Items) {
              if (afl.RegisterException() == 0) {
                sw.WriteLine("\"" + PrepareModel(afl.ConcatAlgo(), ref lyPath) + "\"");
                lyPath._ItemWatcher++;
              }
            }
          }

          ChangeModel(ref lyPath);

          return 0;
        }
        catch {
          // Any failure while opening or writing returns NetworkError without calling ChangeModel.
          return RC.NetworkError;
        }
      }
      else if (type == FileType.Errlst) {
        var rt = VerifyModel(ref lyPath);
        if (rt == RC.Ok) {
          ChangeModel(ref lyPath);
          return 0;
        }
        else return rt;
      }

      // The section name and keys mirror what DefineContainer reads, so a list saved here is
      // loaded by the current reader.
      var ini = new IniFile();
      string sec = "FileList-PC";

      ini.SetInt(sec, "Items", FileList.Count);
      ini.SetFloat(sec, "FLVersion", 7.0m);

      // i numbers the sections F_0, F_1 and so on in view order, pauses and placeholders included.
      int i = 0;
      foreach (AccountContainer fl in FileList_view.Items) {
        sec = string.Format("F_{0}", i++);
        if (fl.StopException()) ini.SetString(sec, "Type", "Pause");
        else if (fl.PopException()) {
          ini.SetString(sec, "Type", "EmptyFolderPlaceholder");
          ini.SetString(sec, "Path", PrepareModel(fl.Path, ref lyPath));
        }
        else {
          ini.SetString(sec, "Type", "File");
          // Type receives two values: the string File at index 0 and the status at index 1, which
          // DefineContainer reads back with GetEnum at index 1.
          ini.SetEnum<AccountContainer.Status>(sec, "Type", fl.m_InfoContainer, 1);
          // Paths go through PrepareModel with the list's directory in lyPath.callbackWatcher; the
          // reader resolves them with SearchContainer against the same directory.
          ini.SetString(sec, "Path", PrepareModel(fl.ConcatAlgo(), ref lyPath));
          if (fl.methodContainer > 0) ini.SetInt(sec, "Pages", fl.methodContainer);
          ini.SetInt(sec, "Attachments", fl.m_BroadcasterContainer);
          if (fl.RevertException() > 0) ini.SetInt(sec, "Root", fl.RevertException());
          // Size and LastModifiedTime are written only when Archive is non-empty, so other files
          // load with the reader's defaults. The time is stored as 16 hex digits of
          // DateTime.ToBinary, and Rc below as 8 hex digits.
          if (!fl.Archive.IsNullOrEmpty()) {
            ini.SetString(sec, "Archive", fl.Archive);
            ini.SetInt(sec, "Archive", fl.PrepareAlgo(), 1);
            ini.SetLong(sec, "Size", fl._StubContainer);
            ini.SetLong(sec, "LastModifiedTime", fl.Date.ToBinary(), 0, "{0:X16}");
          }
          ini.SetUInt(sec, "Rc", (uint)fl.factoryContainer, 0, "{0:X8}");
          ini.SetInt(sec, "Printed", fl.m_RulesContainer);
          ini.SetDateTime(sec, "LastPrintTime", fl.m_ManagerContainer);

          // Skipped for MinValue; the reader sets the delivery time only when the key exists.
          if (fl.systemContainer != DateTime.MinValue) ini.SetLong(sec, "MSG.MessageDeliveryTime", fl.systemContainer.ToBinary());

          if (fl.HasSeparateSettings) {
            ini.SetBool(sec, "HasSeparateSettings", true);

            ini.SetInt(sec, "Copies", fl.DefineAlgo());
            ini.SetInt(sec, "DuplexMode", (int)fl.VisitAlgo());
            ini.SetInt(sec, "PageOrientation", (int)fl.CheckAlgo());
            ini.SetString(sec, "PageRange", fl.MapAlgo());
            ini.SetInt(sec, "SourceTrayID", (int)fl.MoveAlgo());
            ini.Set_StringIntPairsDict(sec, "TrayIdForPages", fl.TrayIdForPages);
            ini.SetInt(sec, "PaperSizeID", (int)fl.DisableAlgo());
            ini.SetInt(sec, "ScaleMode", (int)fl.ResolveAlgo());
            ini.SetInt(sec, "ZoomLevel", fl.DeleteAlgo());
            ini.SetInt(sec, "ColorMode", (int)fl.CollectAlgo());
            // The collage is written only when it differs from a default-constructed
            // Tp_PagesCollage.
            if (fl.PagesCollage != null) {
              var tmp = fl.PagesCollage; var iTmp = new Tp_PagesCollage();
              if (!tmp.Equals(ref iTmp)) fl.PagesCollage.Set(ini, sec + ".PagesCollage", "");
            }
            if (!fl.PrinterProfile.IsNullOrEmpty()) fl.PrinterProfile.Set(ini, sec + ".PrinterProfile");

            ini.SetString(sec, "CustomText", fl.ItemCustomText);
            // CustomText_N keys are written only for indices present in ConnectThread's list; on
            // load, indices missing from that list are passed to CancelThread.
            if(!fl.writerContainer.iteratorContainer.IsNullOrEmpty()) {
              var idx = ConnectThread();
              if (!idx.IsNullOrEmpty()) {
                foreach(var p in fl.writerContainer.iteratorContainer.Keys) {
                  if(idx.Contains(p)) ini.SetString(sec, string.Concat("CustomText", string.Format("_{0}", p)), fl.InsertException(p));
                }
              }
            }
          }

          // Only File entries are counted; pauses and placeholders are written but not counted.
          lyPath._ItemWatcher++;
        }
      }

      RC rt;

      // If SaveToFile fails, SpoolFileError is returned and ChangeModel is not called.
      if (!ini.SaveToFile(lyPath.errorWatcher)) rt = RC.SpoolFileError;
      else {
        rt = 0;
        ChangeModel(ref lyPath);
      }

      return rt;
    }
    #endregion
  }
}
