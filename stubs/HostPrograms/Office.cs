// Plain stand-ins for Microsoft Word, Excel, PowerPoint, Publisher, Visio and Project reached by
// CreateObject("Word.Application"), ("Excel.Application"), ("PowerPoint.Application"),
// ("Publisher.Application"), ("Visio.InvisibleApp") and ("MSProject.Application"): the programs
// can't be had here. They keep the settings the helpers write and map the members the helpers
// call for page counts, PDF export and printing onto HostDocument (no layout engine: see there).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using HostPrograms;

namespace HostPrograms
{
    // The page setup of a document: the page size is the document's, the rest is kept as written.
    public class PageSetup
    {
        private readonly HostDocument m_Doc;
        public PageSetup(HostDocument doc) { m_Doc = doc; }
        public float PageWidth { get => m_Doc.PageWidth; set => m_Doc.PageWidth = value; }
        public float PageHeight { get => m_Doc.PageHeight; set => m_Doc.PageHeight = value; }
        public float LeftMargin { get; set; } = 72;
        public float RightMargin { get; set; } = 72;
        public float TopMargin { get; set; } = 72;
        public float BottomMargin { get; set; } = 72;
        public object FirstPageTray { get; set; }
        public object OtherPagesTray { get; set; }
        public Counter Pages => new Counter(m_Doc.PageCount);
    }

    public class Counter
    {
        public Counter(int count) { Count = count; }
        public int Count { get; }
    }

    internal static class Fixed
    {
        internal static void RefuseXps() => throw new COMException("This stand-in writes PDF only.", HostDocument.E_CantOpen);
    }
}

namespace Word
{
    public class Application
    {
        public Application() { Documents = new Documents(this); }
        public bool Visible { get; set; }
        public string Version => "16.0";
        public object DisplayAlerts { get; set; }
        public object FeatureInstall { get; set; }
        public object AutomationSecurity { get; set; }
        public bool DisplayDocumentInformationPanel { get; set; }
        public object ActivePrinter { get; set; }
        public HostSettings Options { get; } = new HostSettings();
        public HostSettings ActiveWindow { get; } = new HostSettings();
        public HostSettings AddIns => Options;
        public HostSettings WordBasic => Options;
        public Documents Documents { get; }
        public void Quit(object saveChanges = null) { }
    }

    public class Documents : List<Document>
    {
        private readonly Application m_App;
        public Documents(Application app) { m_App = app; }

        public Document Open(string fileName, object confirmConversions = null, object readOnly = null, object addToRecentFiles = null, object passwordDocument = null,
                             object passwordTemplate = null, object revert = null, object writePasswordDocument = null, object writePasswordTemplate = null,
                             object format = null, object encoding = null, object visible = null, object openAndRepair = null, object documentDirection = null,
                             object noEncodingDialog = null, object xmlTransform = null)
        {
            var doc = new Document(fileName, m_App);
            Add(doc);
            return doc;
        }

        public Document OpenNoRepairDialog(string fileName, object confirmConversions = null, object readOnly = null, object addToRecentFiles = null, object passwordDocument = null,
                                           object passwordTemplate = null, object revert = null, object writePasswordDocument = null, object writePasswordTemplate = null,
                                           object format = null, object encoding = null, object visible = null, object openAndRepair = null, object documentDirection = null,
                                           object noEncodingDialog = null, object xmlTransform = null)
            => Open(fileName);
    }

    public class Document : HostDocument
    {
        public Document(string path, Application app) : base(path) { Application = app; PageSetup = new PageSetup(this); }
        public Application Application { get; }
        public object ShowGrammaticalErrors { get; set; }
        public object ShowSpellingErrors { get; set; }
        public HostSettings ActiveWindow { get; } = new HostSettings();
        public PageSetup PageSetup { get; }
        public List<object> Comments { get; } = new List<object>();
        public Fields Fields { get; } = new Fields();
        public Document Content => this;
        public void Activate() { }
        public void Repaginate() { }

        // Characters Start..End of the text (pages joined by line ends); text put there replaces them
        // in the page that holds Start (the message header CWordHelper puts before a mail's text).
        public Range Range(object Start = null, object End = null) => new Range(this, Convert.ToInt32(Start ?? 0), Convert.ToInt32(End ?? Text.Length));

        internal void Replace(int start, int end, string text)
        {
            int n = 0;
            for (; n < m_Pages.Count - 1 && start > m_Pages[n].Length; n++) { start -= m_Pages[n].Length + 1; end -= m_Pages[n].Length + 1; }
            m_Pages[n] = m_Pages[n].Substring(0, start) + text + m_Pages[n].Substring(Math.Max(start, Math.Min(end, m_Pages[n].Length)));
        }

        // 2 = wdStatisticPages, the only statistic the stand-in keeps.
        public int ComputeStatistics(int statistic, object includeFootnotesAndEndnotes = null)
            => statistic == 2 ? PageCount : throw new COMException("Statistic " + statistic + " is not kept.", E_CantOpen);

        // ExportFormat 17 = wdExportFormatPDF; Range 3 = wdExportFromTo.
        public void ExportAsFixedFormat(string outputFileName, int exportFormat, object openAfterExport = null, object optimizeFor = null, object range = null,
                                        object from = null, object to = null, object item = null, object includeDocProps = null, object keepIRM = null,
                                        object createBookmarks = null, object docStructureTags = null, object bitmapMissingFonts = null, object useISO19005_1 = null)
        {
            if (exportFormat != 17) Fixed.RefuseXps();
            if (Convert.ToInt32(range ?? 0) == 3)
                ExportPdf(outputFileName, Convert.ToInt32(from), Convert.ToInt32(to));
            else
                ExportPdf(outputFileName);
        }

        // Range 4 = wdPrintRangeOfPages (Pages); PageType 1/2 = odd/even pages only.
        public void PrintOut(object Background = null, object Append = null, object Range = null, object OutputFileName = null, object From = null, object To = null,
                             object Item = null, object Copies = null, object Pages = null, object PageType = null, object PrintToFile = null, object Collate = null)
        {
            var list = ParsePages(Convert.ToInt32(Range ?? 0) == 4 ? Pages as string : null);
            int nType = Convert.ToInt32(PageType ?? 0);
            if (nType != 0) list = list.Where(n => n % 2 == (nType == 1 ? 1 : 0)).ToList();
            if (Convert.ToBoolean(Application.Options.PrintReverse ?? false)) list.Reverse();
            PrintPages(Application.ActivePrinter as string, Convert.ToInt32(Copies ?? 1), Convert.ToBoolean(Collate ?? true), list);
        }
    }

    public class Fields
    {
        public int Update() => 0;
    }

    public class Range
    {
        private readonly Document m_Doc;
        private readonly int m_Start, m_End;
        public Range(Document doc, int start, int end) { m_Doc = doc; m_Start = Math.Min(start, doc.Text.Length); m_End = Math.Max(m_Start, Math.Min(end, doc.Text.Length)); }
        public HostFont Font { get; } = new HostFont();
        public string Text { get => m_Doc.Text.Substring(m_Start, m_End - m_Start); set => m_Doc.Replace(m_Start, m_End, value); }
        public void Select() { }
    }

    // A range's font: kept as written (no layout).
    public class HostFont
    {
        public object Size { get; set; }
    }
}

namespace Excel
{
    public class Application
    {
        public object Visible { get; set; }
        public object DisplayAlerts { get; set; }
        public string Version => "16.0";
        public Workbooks Workbooks { get; } = new Workbooks();
        public void Quit() { }
    }

    public class Workbooks : List<Workbook>
    {
        public Workbook Open(string filename, object updateLinks = null, object readOnly = null, object format = null, object password = null)
        {
            var book = new Workbook(filename);
            Add(book);
            return book;
        }
    }

    // A page per worksheet.
    public class Workbook : HostDocument
    {
        public Workbook(string path) : base(path) { }

        public List<Worksheet> Worksheets => Enumerable.Range(0, PageCount).Select(i => new Worksheet()).ToList();

        // Type 0 = xlTypePDF.
        public void ExportAsFixedFormat(int type, string filename, object quality = null, object includeDocProperties = null, object ignorePrintAreas = null,
                                        object from = null, object to = null)
        {
            if (type != 0) Fixed.RefuseXps();
            ExportPdf(filename, Convert.ToInt32(from ?? 1), Convert.ToInt32(to ?? 0));
        }

        public void PrintOut(object from = null, object to = null, object copies = null, object preview = null, object activePrinter = null, object printToFile = null, object collate = null)
            => PrintPages(activePrinter as string, Convert.ToInt32(copies ?? 1), Convert.ToBoolean(collate ?? true), Convert.ToInt32(from ?? 1), Convert.ToInt32(to ?? 0));
    }

    // A worksheet and its page setup: one page.
    public class Worksheet
    {
        public Worksheet PageSetup => this;
        public Counter Pages => new Counter(1);
    }
}

namespace PowerPoint
{
    public class Application
    {
        public object Visible { get; set; }
        public string Caption { get; set; } = "PowerPoint";
        public object WindowState { get; set; }
        public object DisplayAlerts { get; set; }
        public object FeatureInstall { get; set; }
        public object AutomationSecurity { get; set; }
        public bool DisplayDocumentInformationPanel { get; set; }
        public Presentations Presentations { get; } = new Presentations();
        public void Quit() { }
    }

    public class Presentations : List<Presentation>
    {
        public Presentation Open(string fileName, object readOnly = null, object untitled = null, object withWindow = null)
        {
            var doc = new Presentation(fileName);
            Add(doc);
            return doc;
        }
    }

    // A page per slide.
    public class Presentation : HostDocument
    {
        public Presentation(string path) : base(path) { PrintOptions = new PrintOptions(); }
        public Slides Slides => new Slides(PageCount);
        public PrintOptions PrintOptions { get; }

        // FixedFormatType 2 = ppFixedFormatTypePDF; PrintRange: the slides to write.
        public void ExportAsFixedFormat(string path, int fixedFormatType, object intent = null, object frameSlides = null, object handoutOrder = null, object outputType = null,
                                        object printHiddenSlides = null, object printRange = null, object rangeType = null, object slideShowName = null,
                                        object includeDocProperties = null, object keepIRMSettings = null, object docStructureTags = null, object bitmapMissingFonts = null,
                                        object useISO19005_1 = null, object externalExporter = null)
        {
            if (fixedFormatType != 2) Fixed.RefuseXps();
            var r = printRange as PrintRange;
            ExportPdf(path, r?.Start ?? 1, r?.End ?? 0);
        }

        // Prints by PrintOptions: printer, copies, collation and ranges.
        public void PrintOut(object from = null, object to = null, object printToFile = null, object copies = null, object collate = null)
        {
            var po = PrintOptions;
            var slides = po.Ranges.Count == 0 ? ParsePages(null) : po.Ranges.SelectMany(r => Range(r.Start, r.End)).ToList();
            PrintPages(po.ActivePrinter as string, Convert.ToInt32(copies ?? po.NumberOfCopies ?? 1), Convert.ToInt32(collate ?? po.Collate ?? -1) != 0, slides);
        }
    }

    public class Slides
    {
        public Slides(int count) { Count = count; }
        public int Count { get; }
        public Slide Item(int index) => index >= 1 && index <= Count ? new Slide { SlideNumber = index } : throw new COMException("No slide " + index + ".", HostDocument.E_CantOpen);
    }

    public class Slide
    {
        public int SlideNumber { get; set; }
    }

    public class PrintOptions
    {
        public object ActivePrinter { get; set; }
        public object NumberOfCopies { get; set; }
        public object Collate { get; set; }
        public object OutputType { get; set; }
        public object PrintColorType { get; set; }
        public object RangeType { get; set; }
        public PrintRanges Ranges { get; } = new PrintRanges();
    }

    public class PrintRanges : List<PrintRange>
    {
        public PrintRange Add(int start, int end)
        {
            var r = new PrintRange { Start = start, End = end };
            base.Add(r);
            return r;
        }

        public void ClearAll() => Clear();
    }

    public class PrintRange
    {
        public int Start { get; set; }
        public int End { get; set; }
    }
}

namespace Publisher
{
    public class Application
    {
        public string Version => "16.0";
        public Window ActiveWindow { get; } = new Window();
        public Document ActiveDocument { get; private set; }
        public Document Open(string fileName, object readOnly = null, object addToRecentFiles = null, object saveChanges = null) => ActiveDocument = new Document(fileName);
        public void Quit() { }
    }

    public class Window
    {
        public bool Visible { get; set; }
    }

    public class Document : HostDocument
    {
        public Document(string path) : base(path) { }
        public Counter Pages => new Counter(PageCount);
        public object ActivePrinter { get; set; }

        // Format 2 = pbFixedFormatTypePDF.
        public void ExportAsFixedFormat(int format, string filename, object intent = null, object includeDocumentProperties = null, object resolutionCompressed = null,
                                        object resolutionNonCompressed = null, object resolutionLine = null, object from = null, object to = null, object copies = null,
                                        object printStyle = null, object colorMode = null, object openAfterExport = null, object docStructureTags = null,
                                        object bitmapMissingFonts = null, object useISO19005_1 = null)
        {
            if (format != 2) Fixed.RefuseXps();
            ExportPdf(filename, Convert.ToInt32(from ?? 1), Convert.ToInt32(to ?? 0));
        }

        // Format 6 = pbFileRTF, else plain text (9 = pbFileTextOnly): the document's text.
        public void SaveAs(string filename, object format = null) => SaveText(filename, Convert.ToInt32(format ?? 0) == 6);

        public void PrintOutEx(object from = null, object to = null, object printToFile = null, object copies = null, object collate = null, object printStyle = null)
            => PrintPages(ActivePrinter as string, Convert.ToInt32(copies ?? 1), Convert.ToBoolean(collate ?? true), Convert.ToInt32(from ?? 1), Convert.ToInt32(to ?? 0));
    }
}

namespace Visio
{
    public class InvisibleApp
    {
        public object AlertResponse { get; set; }
        public object Visible { get; set; }
        public string Version => "16.0";
        public Documents Documents { get; } = new Documents();
        public void Quit() { }
    }

    public class Documents : List<Document>
    {
        public Document OpenEx(string fileName, object flags = null)
        {
            var doc = new Document(fileName);
            Add(doc);
            return doc;
        }
    }

    // The pages of the drawing; background pages are written and printed only behind others, so not on their own.
    public class Document : HostDocument
    {
        public Document(string path) : base(path) { }
        public List<Page> Pages => Enumerable.Range(1, PageCount).Select(n => new Page { Background = m_BackgroundPages.Contains(n) ? 1 : 0 }).ToList();
        public object Printer { get; set; }
        private IEnumerable<int> Foreground => Range(1, 0).Where(n => !m_BackgroundPages.Contains(n));

        // FixedFormat 1 = visFixedFormatPDF.
        public void ExportAsFixedFormat(int fixedFormat, string outputFileName, object intent = null, object printRange = null)
        {
            if (fixedFormat != 1) Fixed.RefuseXps();
            ExportPdf(outputFileName, Foreground);
        }

        public void Print() => PrintPages(Printer as string, 1, true, Foreground);
    }

    public class Page
    {
        public int Background { get; set; }
    }
}

namespace MSProject
{
    public class Application
    {
        public object Visible { get; set; }
        public object DisplayAlerts { get; set; }
        public string Version => "16.0";
        public HostDocument ActiveProject { get; private set; }

        public bool FileOpenEx(string name, object readOnly = null, object merge = null, object taskInformation = null, object table = null, object sheet = null,
                               object noAuto = null, object userID = null, object databasePassWord = null)
        {
            ActiveProject = new HostDocument(name);
            return true;
        }

        public bool FileCloseEx(object save = null)
        {
            ActiveProject?.Close();
            ActiveProject = null;
            return true;
        }

        // FileType 0 = pjPDF.
        public bool DocumentExport(string fileName, object fileType = null)
        {
            if (Convert.ToInt32(fileType ?? 0) != 0) Fixed.RefuseXps();
            ActiveProject.ExportPdf(fileName);
            return true;
        }

        public void Quit() { }
    }
}
