using System.Windows;
using Utils;

namespace PrintConductor
{
    /// <summary>
    /// Per-file print options that override the shared settings for one file in a batch; everything
    /// else is taken from the shared settings.
    /// </summary>
    public class FileEntry_SeparateSettings
    {
        public int copies;
        public string pageRange;
        public SourceTrayId sourceTrayID;
        public PaperSizeId paperSizeID;
        public DuplexMode duplexMode;
        public PageOrientation pageOrientation;
        public PrinterColorMode colorMode;
        public string customText;

        /// <summary>
        /// Seeds every value from the main window's current printer options, so this must only run
        /// once the main window exists and is a MainWindow, or the cast gives null and the reads
        /// throw.
        /// </summary>
        public FileEntry_SeparateSettings()
        {
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
            copies = mainWindow.printProcessor.settings.copyCount;
            pageRange = mainWindow.printProcessor.pageRange;
            sourceTrayID = mainWindow.printProcessor.settings.firstPageSourceTrayId;
            paperSizeID = mainWindow.printProcessor.settings.paperSizeId;
            duplexMode = mainWindow.printProcessor.settings.duplexMode;
            pageOrientation = mainWindow.printProcessor.settings.pageOrientation;
            colorMode = mainWindow.printProcessor.settings.colorMode;
            // Null means no custom text; AddToIniFile then writes no CustomText key.
            customText = null;
        }

        public IniFile ToIniFile(string section, int setCopies = 0)
        {
            IniFile ini = new IniFile();
            AddToIniFile(section, ini, setCopies);
            return ini;
        }
        /// <summary>
        /// The copies of this file in each set of a run that repeats the list setCopies times
        /// (collated by set). copies is seeded from the run's count, so a file whose copies still
        /// equal it stands once in each set; other copies are its own and go into every set.
        /// </summary>
        internal int CopiesPerSet(int setCopies)
        {
            return copies == setCopies ? 1 : copies;
        }
        /// <summary>
        /// Enums are stored as their integer values, so renumbering an enum changes what saved
        /// files mean. In a run collated by set (setCopies > 0) Copies is the copies per set.
        /// </summary>
        public void AddToIniFile(string section, IniFile ini, int setCopies = 0)
        {
            ini.SetInt(section, "Copies", setCopies > 0 ? CopiesPerSet(setCopies) : copies);
            ini.SetInt(section, "DuplexMode", (int)duplexMode);
            ini.SetInt(section, "PageOrientation", (int)pageOrientation);
            ini.SetString(section, "PageRange", pageRange);
            ini.SetInt(section, "InputBinNumber", (int)sourceTrayID);
            ini.SetInt(section, "PageSizeID", (int)paperSizeID);
            ini.SetInt(section, "ColorMode", (int)colorMode);
            if (customText != null) ini.SetString(section, "CustomText", customText);
        }

        internal FileEntry_SeparateSettings Clone()
        {
            // The constructor reads the main window first, but CopyFrom then overwrites every
            // field.
            FileEntry_SeparateSettings b = new FileEntry_SeparateSettings();
            b.CopyFrom(this);
            return b;
        }

        internal void CopyFrom(FileEntry_SeparateSettings b)
        {
            copies = b.copies;
            pageRange = b.pageRange;
            sourceTrayID = b.sourceTrayID;
            paperSizeID = b.paperSizeID;
            duplexMode = b.duplexMode;
            pageOrientation = b.pageOrientation;
            colorMode = b.colorMode;
            customText = b.customText;
        }
    }
}
