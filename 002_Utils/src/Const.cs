using System.Diagnostics.CodeAnalysis;
namespace Utils {
  public static partial class Const {
    /// <summary>
    /// The leak limit is in megabytes.
    /// </summary>
    public const int DefaultLeaksLimitMb = 512;
    public const int DefaultRestartAfterJobs = 4096;

    /// <summary>
    /// Page-range value meaning every page.
    /// </summary>
    public const string AllPages = "all";

    /// <summary>
    /// Asterisks keep these from matching a real worksheet name.
    /// </summary>
    public const string DefaultWorksheet = "*default*";
    public const string AllWorksheets = "*all*";

    /// <summary>
    /// Placeholder to be replaced by the source file's password.
    /// </summary>
    public const string Macro_SrcPwdSign = "{*SrcPwd}";

    // From /// Work Interfaces/Job Rule Actions/Document Rule Actions:
    public const string Macro_OutFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}";

    // -- NetXCMJob class and JobRuleActions interface consts --
    // This value is used on Insert. It indicates that the PDF file(s) should be inserted at the beginning of the current document.
    public const int InsertTo_Begin = 0x0000;          // Prepend
    // This value is used on Insert. It indicates that the PDF file(s) should be inserted at the end of the current document.
    public const int InsertTo_End = -1;                // Append
    // -- End of JobRuleActions interface consts --
  }
}
