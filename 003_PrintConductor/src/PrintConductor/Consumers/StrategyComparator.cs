using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using PrintConductor.Messages;
using System.Windows.Controls;
using TaskProcessor.Communicator;
using Utils;
using System.Reflection;
using System.Windows;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Visitors;

namespace PrintConductor.Consumers
{
  /// <summary>
  /// Application log.<para/>
  /// Writes a header with license, disk, .NET, installed applications and printers information,
  /// program and item settings, operation messages and a footer when the log is closed.
  /// </summary>
  public class StrategyComparator : AppLogger
  {
    /// <summary>Initializes a new instance of the <see cref="StrategyComparator" /> class.</summary>
    /// <param name="fileName">The full path of log file.</param>
    public StrategyComparator( string fileName ) : base( fileName )
    {
      // The base logger reads these defaults; the size limit is 16*1024*1024 = 16,777,216 bytes.
      VerMajor = 11;
      VerMinor = 0;

      Def_SizeLimit = 16*1024*1024;

      Def_HistorySize = 128;
    }

    #region Common

    /// <summary>
    /// Opens the log and writes start information.<para/>
    /// Without a main window only a start log is opened, which is removed at exit.
    /// </summary>
    /// <param name="value">Main window, or <c>null</c> at startup.</param>
    /// <param name="selection">Returned by opening the log.</param>
    /// <param name="tag">Returned by opening the log.</param>
    /// <returns><c>true</c> if the log was opened.</returns>
    public bool LogoutProperty(TaskMessage value, out string selection, out string tag)
    {
      // A null main window means startup: only a start log is opened and it is removed at exit. No
      // header is written because the header data comes from the window.
      if (value == null)
          {
              DefaultFilenamePrefix = "Start-log ";
              RemoveAtExit = true;
              return OpenAppLog(out selection, out tag);
      }
      else
      {
        DefaultFilenamePrefix = "Log ";
        // If opening fails, nothing else is written and the out values are whatever OpenAppLog
        // returned.
        if (!OpenAppLog(out selection, out tag))
          return false;
        // This is set only after the log is open. The license and activation details come from the
        // main window's dispatcher.
        AppComment = string.Format("Commercial license ({0}), Built on: {1}, Activation: {2}, Settings: {3}",
          value._Dispatcher.templateComparator.Serial, Utils.Func.GetBuildTimeAsString((Assembly)null), value._Dispatcher.templateComparator.CollectAuthentication(),
          value._Dispatcher.templateComparator.ListAuthentication());
        StringBuilder sb = new StringBuilder();
        string volume;
        // Sizes are in bytes. The percentage uses integer division: 250 free of 1000 total gives
        // 25%.
        ulong total, free;

        // Temporal folder
        if( GetProperty ( value.m_Object.TempFolderPath, out volume, out total, out free) )
            sb.Append(string.Format("Disk \"{0}\"{1} Total: {2}, Free: {3} ({4}%)\n", volume, Symbols.Tab, Utils.Func.ByteSize2ShortString(total),
                    Utils.Func.ByteSize2ShortString(free), (free * 100) / total));

        // .Net version
        string v = Win32.GetDotNetVersionListAsString();
        // The <<Span>> and <<Bold>> markup is stored in the header text as written.
        if (v.IsNullOrEmpty())
          sb.Append("\n<<Span Background=\"Red\" Foreground=\"White\">>Any .NET not installed<</Span>>\n");
        else
          sb.Append(string.Format("\nInstalled .NET versions:{0} {1}\n", Symbols.Tab, v));

        // Applications
        sb.Append(string.Format("\nInstalled Applications:{0}\n", Symbols.Tab));
        // Every AppId is checked. Only outdated and unknown applications are listed; missing
        // entries and other statuses are skipped.
        foreach (AppId id in Enum.GetValues(typeof(AppId)))
        {
          AppsInfo.AppItemInfo ai = value.m_Object.appInfo.GetAppInfo(id);
          if (ai == null)
            continue;

          if (ai.status == AppStatus.Outdated)
            sb.Append(string.Format("{0} {1}\n", Symbols.Tab, ai.fullname));
          else if (ai.status == AppStatus.Unknown)
            sb.Append(string.Format("{0} {1}. This version is not supported! Please contact support for detail.\n", Symbols.Tab, ai.fullname));
        }

        // Printers
        sb.Append(string.Format("Installed printers:{0}\n", Symbols.Tab));
        // A null or empty list produces the red "no printers" line.
        List<string> printers = PrinterWrapper.GetInstalledPrinters();
        if (printers.IsNullOrEmpty())
          sb.Append(string.Format("<<Span Background=\"Red\" Foreground=\"White\">>There are no printer(s) installed<</Span>>\n"));
        else
        {
          string def = PrinterWrapper.GetDefaultPrinter();
          foreach (string s in printers)
          {
            // The default printer is matched by exact, case-sensitive name.
            if (def == s)
              sb.Append(string.Format("{0} <<Bold>>\"{1}\" [default]<</Bold>>\n", Symbols.Tab, s));
            else
              sb.Append(string.Format("{0} \"{1}\"\n", Symbols.Tab, s));
          }
        }

        // The header is written once, after all sections have been built.
        PrintHeader(sb.ToString());
      }

      return true;
    }

    /// <summary>
    /// Gets total and free space of the drive where specified path points to.
    /// </summary>
    /// <param name="path">Absolute path to check drive root and available size.</param>
    /// <param name="volume">On success returns drive root without trailing backslash.</param>
    /// <param name="total">On success returns drive total space in bytes.</param>
    /// <param name="free">On success returns free space available to a caller in bytes.</param>
    /// <returns>Method returns <c>true</c> on success and <c>false</c> otherwise.</returns>
    private static bool GetProperty(string path, out string volume, out ulong total, out ulong free)
    {
      // The out values are assigned before the try because exceptions are swallowed. On failure
      // the caller gets a null volume and zero sizes.
      total = free = 0;
      volume = null;
      try
          {
              if (Win32.GetDriveCapacity(path, out total, out free))
        {
          // For example, a path under "C:\Temp" has the root "C:\", which becomes "C:".
          volume = Path.GetPathRoot(path).TrimEnd('\\');
          return true;
        }
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Write to log final information and close log.
    /// </summary>
    public void ConnectProperty()
    {
      RestoreOutput(null, "e");
      if (VerbosityLevel > LogLevel.Normal)
              ExcludeProperty("Ended", false);

      // The footer must come before Close, since nothing can be written after the log is closed.
      PrintFooter(); // First finish line in any case
      Close();           // Close current log (opened by LogoutProperty) in any case
    }

    /// <summary>
    /// Write operation message and optionally show it in the main window.
    /// </summary>
    /// <param name="info">Message to write to log.</param>
    /// <param name="containssecond">If <c>true</c>, the message is passed to the main window too.</param>
    internal void ExcludeProperty(string info, bool containssecond = false)
    {
              // Writing to the log depends on verbosity, but forwarding to the main window does
              // not.
              if (VerbosityLevel > LogLevel.Normal)
                  Info("PC." + info);
              if (containssecond)
                  (Application.Current.MainWindow as PrintConductor.Messages.TaskMessage).ChangeContainer(info);
    }

    /// <summary>
    /// Write error message.
    /// </summary>
    /// <param name="info">Message to write to log.</param>
    internal void MoveProperty(string info)
    {
            // Errors are written at every verbosity level, with the same "PC." prefix as info
            // messages.
            Error("PC." + info);
    }

    #endregion

    #region PC

    /// <summary>
    /// Log current program settings.
    /// </summary>
    internal void RunProperty(TaskMessage value)
    {
                  // Settings are logged only above Normal verbosity.
                  if (VerbosityLevel <= LogLevel.Normal)
                      return;

      T.Enabled = false;
      // Create list
      var fs = PrintConductor.Visitors.TagContainer.PrintProperty(value.mapping);
      // Only settings that differ from their defaults are added to the list from PrintProperty.
      foreach (var it in PrintConductor.Visitors.FacadeModelVisitor.ExcludeIssuer(value.mapping, value))
        if (!it.IsDefault)
          fs.Add(it);
      foreach (var it in PrintConductor.Visitors.FacadeModelVisitor.MoveIssuer(value.mapping))
        if (!it.IsDefault)
          fs.Add(it);

      LogSettingsAs2ColumnTable(fs, "Settings");

      T.Enabled = true;
    }

    /// <summary>
    /// Log list of customized items.
    /// </summary>
    internal void ViewProperty(TaskMessage res, AccountContainer cust)
    {
              // Item settings are logged only above Normal verbosity.
              if (VerbosityLevel <= LogLevel.Normal)
        return;

      // Log an item list if there are customized items only
      if (cust.HasSeparateSettings)
      {
        // List of settings which will be logged
        T.Enabled = false;
        List<Tuple<string, int>> attr, key;
        // ListBase fills attr and key, which ManageBase then uses to build the table.
        IssuerContainer.ListBase ( cust, out attr, out key);

        PropertyItemList pl = IssuerContainer.ManageBase(null, cust, "Item settings", attr, key);
        LogSettingsAs2ColumnTable(pl, "Item settings");
        T.Enabled = true;
      }
      else    // No settings for any item. Just log this
        Info("All item settings are default");
    }

    /// <summary>
    /// The new file starts by naming the previous log file def, so the two files can be followed in
    /// order.
    /// </summary>
    protected override void AfterOpenNextLog(string def)
    {
      Warning($"This log file is a follow-up to log file \"{def}\"");
    }

    #endregion
  }
}
