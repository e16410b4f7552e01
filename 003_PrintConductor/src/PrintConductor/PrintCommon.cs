namespace PrintCommon
{
    /// <summary>
    /// Names of the app's INI sections and keys (IniSettings) and their defaults. Each key is
    /// written and read under the same name, so a value saved by CopyToIni is found by LoadImpl.
    /// </summary>
    public static class Constants
    {
        public const string AppName                     = "PrintConductor";

        public static class Sections
        {
            public const string General                 = "General";
            // The sections TaskInvoker's settings editor writes the communicator and converter rows under.
            public static readonly string Communicator  = TaskProcessor.Communicator.__Res.GetString("PropItems_Task_Section");
            public static readonly string Converter     = TaskProcessor.Communicator.__Res.GetString("PropItems_Convert_Section");
            public const string Printer                 = "Printer";
            public const string Actions                 = "Actions";
            public const string HttpHeaders             = "HttpHeaders";
            public const string Interface               = "Interface";
        }

        // [General]
        public const string RanFirstTime                = "RanFirstTime";
        public const string SafePrintMode               = "SafePrintMode";
        public const string CheckForNewVersions         = "CheckForNewVersions";
        public const string PrivacyMode                 = "PrivacyMode";
        public const string EnableProxy                 = "EnableProxy";
        public const string ToggleStartOnSystemBoot     = "ToggleStartOnSystemBoot";
        public const string RemoveFilesFromQueue        = "RemoveFilesFromQueue";
        public const string RestartOnError              = "RestartOnError";
        public const string RestartFaultlessSession     = "RestartFaultlessSession";
        public const string ForceWatchDirs              = "ForceWatchDirs";
        public const string UniqueLog                   = "UniqueLog";
        public const string VerboseLevel                = "VerboseLevel";
        public const string Language                    = "Language";
        public const string ReportServer                = "ReportServer";
        public const string SkipFilesMask               = "SkipFilesMask";
        public const string System                      = "System";
        public const string InternalWindow              = "InternalWindow";
        public const string Communicator                = "Communicator";
        public const string DekstopIcons                = "DekstopIcons";
        public const string Actions                     = "Actions";
        public const string HttpHeaders                 = "HttpHeaders";

        // [Printer]
        public const string NewestPrinter               = "NewestPrinter";
        public const string DefaultPrinter              = "DefaultPrinter";
        public const string DefaultPrinterConfigOverride = "DefaultPrinterConfigOverride";

        // [Interface]
        public const string ShowPrintEstimationDialog   = "ShowPrintEstimationDialog";

        // Defaults. Error and event reports go to this machine unless the INI names another server.
        public const string DefaultHTTPServer           = "localhost";
        public const string DefaultActions              = "";
        public const string DefaultHttpHeaders          = "";
    }
}
