/*
 * Explains why some files could not be added to the list. The constructor turns the counts and
 * name lists of an ExceptionContainerMessage into an HTML page and shows it in the WebBrowser
 * control. The page has up to six sections in a fixed order, each emitted only when its count or
 * list is non-zero: missing files, a summary with instructions, applications to install,
 * unsupported extensions, files needing a newer Windows, and files that failed to load. Long lists
 * are capped by MaxListItems. Other handlers open a help link or close the dialog with a true
 * result.
 */
using System;
using System.Net;
using System.Windows;
using Utils;
using Utils.Controls;
using TaskProcessor.Communicator;
using Utils.Styles;
using PrintConductor.Consumers;
using Utils.Localization;
using PrintConductor.Visitors;

namespace PrintConductor.Messages
{
  /// <summary>
  /// Interaction logic for ListenerComparator.xaml
  /// </summary>
  public partial class ListenerComparator : Window
  {
    /// <summary>
    /// Cap on listed entries. In the missing-files and application sections, the rows at the cap
    /// are replaced by an ellipsis and the final entry.
    /// </summary>
    private const int MaxListItems = 1024;
    /// <summary>
    /// Compared with the numeric value of an AppId to add a download link below that application's
    /// row.
    /// </summary>
    private const int GhostscriptAppCode = 210;
    private const int OpenOfficeAppCode = 209;

    private TaskMessage _RequestComparator;

    public ListenerComparator(TaskMessage.ExceptionContainerMessage key)
    {
      _RequestComparator = Application.Current.MainWindow as TaskMessage;

      //dialog box icons are required for Vista and above.
      if ((int)OSVersionInfo.VersionNumber >= 12)
        (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Dialog);

      InitializeComponent();

      // The title changes only when every file the user tried to add was missing, for example 5
      // attempted and 5 not found.
      if (key._WriterModel == key.methodModel)
        Title = T._("Files not found");

      // Prepare html document for WebBrowser element
      WebBrowser.NavigateToString(NewProperty(key));
    }


    private void AwakeProperty(object sender, RoutedEventArgs e)
    {
      // Format help link
      Win32.ShellExecute((Application.Current as RequestModelVisitor).CountProperty("unsupported-files", "df-files-frequest"));
    }

    private void VisitProperty(object sender, RoutedEventArgs e)
    {
      DialogResult = true;
      Close();
    }

    /// <summary>
    /// True when any of the three applications is reported Outdated. An application with no info
    /// counts as not Outdated, because a null status never equals Outdated.
    /// </summary>
    private bool RegisterProperty()
    {
      if (!(_RequestComparator.m_Object.appInfo.GetAppInfo(AppId.LO)?.status == AppStatus.Outdated))
      {
        if (!(_RequestComparator.m_Object.appInfo.GetAppInfo(AppId.OO)?.status == AppStatus.Outdated))
        {
          if (!(_RequestComparator.m_Object.appInfo.GetAppInfo(AppId.Ghost)?.status == AppStatus.Outdated))
            return false;
        }
      }

      return true;
    }

    private string NewProperty(TaskMessage.ExceptionContainerMessage spec)
    {
      // Concat tag exts list
      spec.ConcatList();

      // The page is built by string concatenation. File names and extensions from the message are
      // HTML-encoded, while the instruction lines from the three watcher lists are inserted as
      // they are.
      string page = "<!DOCTYPE html><html><head><meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-16\"></head>" + Symbols.CrLf
                  + "<style>body, p, td { font-family: \"Segoe UI\"; font-size: 80%; }</style><body>" + Symbols.CrLf;

      // Table
      page += string.Format("It seems that you are trying to add <b>{0}</b> file(s) to the list.", spec.methodModel)
                   + string.Format(" {0} has successfully added only <b>{1}</b> file(s).<br><br>",
                       "Print Conductor", spec.broadcasterModel);

      // Table row 1: Missed files
      if (spec._WriterModel > 0)
      {
        page += string.Format("<b>{0}</b> file(s) are not found:<br>", spec._WriterModel);

        // Set when more files are missing than names were collected. With 2000 names and a larger
        // count, rows 0 to 1021 are listed, row 1022 becomes an ellipsis and row 1023 shows the
        // last name.
        bool sizei = spec._WriterModel > spec.m_TestsModel.Count;
        for (int i = 0; i < Math.Min(MaxListItems, spec.m_TestsModel.Count); i++)
        {
          if (sizei && i == MaxListItems - 2)
            page += "&emsp;...<br>";
          else if (sizei && i == MaxListItems - 1)
            page += "&emsp;<b>" + WebUtility.HtmlEncode(spec.m_TestsModel[spec.m_TestsModel.Count - 1]) + "</b><br>";
          else
            page += "&emsp;<b>" + WebUtility.HtmlEncode(spec.m_TestsModel[i]) + "</b><br>";
        }

        page += "<br>";
      }

      // Table row 2: Unsupported file types
      if (spec.m_WrapperModel > 0 || spec.productModel > 0 || spec.taskModel > 0)
      {
        page += string.Format("Please do the following to enable printing of the <b>{0}</b> remaining file(s):<br>",
                        spec.m_WrapperModel + spec.productModel + spec.taskModel);

        foreach (string s in spec._ContainerWatcher) page += s + "<br>";
        foreach (string s in spec.comparatorWatcher) page += s + "<br>";
        foreach (string s in spec.issuerWatcher) page += s + "<br>";

        page += "<br>";
      }

      // Table row 3: Missed apps, sort ext-apps by apps
      if (spec.productModel > 0)
      {
        page += string.Format("<b>{0}</b> file(s) need to install the following applications:<br>", spec.productModel);

        // Here the cap is tested against the list itself, so 1500 tuples list rows 0 to 1021, then
        // an ellipsis, then tuple 1499.
        bool sizei = spec._ModelWatcher.Count > MaxListItems;
        for (int i = 0; i < Math.Min(MaxListItems, spec._ModelWatcher.Count); i++)
        {
          if (sizei && i == MaxListItems - 2)
            page += "&emsp;...<br>";
          else
          {
            string name = "";
            string tag;
            AppId id;
            if (sizei && i == MaxListItems - 1)
            {
              tag = spec._ModelWatcher[spec._ModelWatcher.Count - 1].Item1;
              id = spec._ModelWatcher[spec._ModelWatcher.Count - 1].Item2;
            }
            else
            {
              tag = spec._ModelWatcher[i].Item1;
              id = spec._ModelWatcher[i].Item2;
            }

            tag = WebUtility.HtmlEncode(tag);

            // If the application has no info, the name stays empty in the generic line.
            AppsInfo.AppItemInfo ai = _RequestComparator.m_Object.appInfo.GetAppInfo(id);
            if (ai != null)
              name = ai.name;

            // Checked in order: AppId.Visio first, then any Office id when m_TagModel is true,
            // otherwise the generic line with the looked-up name.
            if (id == AppId.Visio)
              page += "&emsp;Install Microsoft Visio 2010 or above if you need process <b>" + tag + "</b> files<br>";
            else if (spec.m_TagModel == true && AppsInfo.IsMsOffice(id))
              page += "&emsp;Install Microsoft Office 2007 SP2 or above to process <b>" + tag + "</b> files<br>";
            else
              page += "&emsp;Install <b>" + name + "</b> to process <b>" + tag + "</b> files<br>";

            if ((int)id == GhostscriptAppCode)
              page += "&emsp;<a href=\"http://www.ghostscript.com/\">http://www.ghostscript.com/</a><br>";
            else if ((int)id == OpenOfficeAppCode)
              page += "&emsp;<a href=\"http://www.openoffice.org/\">http://www.openoffice.org/</a><br>";
          }
        }

        page += "<br>";
      }

      // Table row 4: Unsupported file extensions
      if (spec.m_WrapperModel > 0)
      {
        // The heading counts the listed extensions, while the section itself and the trailing
        // ellipsis depend on m_WrapperModel.
        page += string.Format("<b>{0}</b> file(s) types are not supported so far. Send us a feature request by clicking \"Request a new feature\""
                        + " for adding the ability to print the following file type(s):<br>", spec.threadWatcher.Count);

        page += "&emsp;";
        for (int i = 0; i < spec.threadWatcher.Count; i++)
        {
          page += "<b>" + WebUtility.HtmlEncode(spec.threadWatcher[i]) + "</b> ";

          // Breaks the row after every 16th entry, at indexes 15, 31, 47 and so on.
          if (i % 16 == 15) page += "<br>&emsp;";
        }

        if (spec.m_WrapperModel > MaxListItems) page += "<br>&emsp;<b>...</b>";

        page += "<br>";
      }

      // Table row 5: Windows version
      if (spec.taskModel > 0)
      {
        // Same layout as the extension section, driven by taskModel and the baseWatcher list.
        page += string.Format(T._("<b>{0}</b> file(s) were not added to the list. Please note that OS Windows 10 (or newer) is required for processing these types of files.<br>"),
                        spec.baseWatcher.Count);

        page += "&emsp;";
        for (int i = 0; i < spec.baseWatcher.Count; i++)
        {
          page += "<b>" + WebUtility.HtmlEncode(spec.baseWatcher[i]) + "</b> ";

          if (i % 16 == 15) page += "<br>&emsp;";
        }

        if (spec.taskModel > MaxListItems) page += "<br>&emsp;<b>...</b>";

        page += "<br>";
      }

      // Table row 6: Unknown error for these files
      if (spec.procModel.Count > 0)
      {
        page += string.Format("The following <b>{0}</b> files could not load:<br>", spec.procModel.Count);
        // Each pair is printed as the first item, a colon, then the second item, both encoded.
        foreach (Tuple<string, string> t in spec.procModel)
          page += WebUtility.HtmlEncode(t.Item1) + ": " + WebUtility.HtmlEncode(t.Item2) + "<br>";
      }

      // End page
      page += "</body></html>\r\n";

      return page;
    }
  }
}
