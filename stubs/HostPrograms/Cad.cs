// Plain stand-ins for CorelDRAW, SolidWorks, Solid Edge, Inventor View and Mathcad Prime reached by
// CreateObject("CorelDRAW.Application"), ("SldWorks.Application"), ("InventorView.Application")
// and ("MathcadPrime.Application"); Solid Edge's, by full class name SolidEdge.Application, is not
// reached under Mono (its helper goes through GetActiveObject / GetTypeFromProgID, which Mono lacks).
// The programs can't be had here. They map the members the helpers call for page counts, PDF
// export and printing onto HostDocument (no drawing is rendered: a drawing's pages carry its text).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using HostPrograms;

namespace CorelDRAW
{
    public class Application
    {
        public bool Visible { get; set; }
        public int StartupMode { get; set; }
        public Document OpenDocument(string fileName, int codePage = 0) => new Document(fileName);
        public void Quit() { }
    }

    // A clear-text CGM's pictures (BEGPIC) are its pages.
    public class Document : HostDocument
    {
        public Document(string path) : base(path)
        {
            var pics = Regex.Split(Text, @"(?=\bBEGPIC\b)").Where(p => p.Contains("BEGPIC")).ToList();
            if (pics.Count > 0) m_Pages = pics;
        }

        public Counter Pages => new Counter(PageCount);
        public void PublishToPDF(string fileName) => ExportPdf(fileName);
    }
}

namespace SldWorks
{
    public class Application
    {
        public bool Visible { get; set; }
        public ModelDoc ActiveDoc { get; private set; }

        public ModelDoc OpenDoc6(string fileName, int type, int options, string configuration, ref int errors, ref int warnings)
            => ActiveDoc = new ModelDoc(fileName);

        public bool LoadFile2(string fileName, string argString)
        {
            ActiveDoc = new ModelDoc(fileName);
            return true;
        }

        // 1 = swExportPdfData.
        public ExportPdfData GetExportFileData(int fileDataType) => new ExportPdfData();
        public void CloseAllDocuments(bool includeUnsaved) { ActiveDoc = null; }
        public void ExitApp() { }
    }

    // A sheet per page.
    public class ModelDoc : HostDocument
    {
        public ModelDoc(string path) : base(path) { Extension = new ModelDocExtension(this); }
        public ModelDocExtension Extension { get; }
        public string[] GetSheetNames() => Enumerable.Range(1, PageCount).Select(n => "Sheet" + n).ToArray();

        public bool PrintOut2(int fromPage, int toPage, int numCopies, bool collate, string printer, double scale, bool printToFile)
        {
            PrintPages(printer, numCopies, collate, fromPage, toPage);
            return true;
        }
    }

    public class ModelDocExtension
    {
        private readonly ModelDoc m_Doc;
        public ModelDocExtension(ModelDoc doc) { m_Doc = doc; }

        // Writes the sheets the export data names (all when it names none) as a PDF.
        public bool SaveAs(string name, int version, int options, object exportData, ref int errors, ref int warnings)
        {
            var names = ((exportData as ExportPdfData)?.Sheets as string[]) ?? m_Doc.GetSheetNames();
            m_Doc.ExportPdf(name, names.Select(s => int.Parse(s.Substring(5))));
            return true;
        }
    }

    public class ExportPdfData
    {
        public object Which { get; set; }
        public object Sheets { get; set; }

        public bool SetSheets(int which, object sheets)
        {
            Which = which;
            Sheets = sheets;
            return true;
        }
    }
}

namespace SolidEdge
{
    public class Application
    {
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public string Version => "219.00";
        public Documents Documents { get; } = new Documents();
        public void Activate() { }
        public void Quit() { }
    }

    public class Documents : List<Document>
    {
        public Document Open(string fileName, object docTemplate = null, object linkFolder = null, object readOnly = null, object importOptions = null, object updateLinks = null)
        {
            var doc = new Document(fileName);
            Add(doc);
            return doc;
        }
    }

    public class Document : HostDocument
    {
        public Document(string path) : base(path) { }

        // The target's type by its extension: PDF only.
        public void SaveAs(string newName)
        {
            if (!newName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
                throw new COMException("This stand-in writes PDF only.", E_CantOpen);
            ExportPdf(newName);
        }
    }
}

namespace InventorView
{
    public class Application
    {
        public object Visible { get; set; }
        public string Version => "2024";
        public Documents Documents { get; } = new Documents();
        public void Quit() { }
    }

    public class Documents : List<Document>
    {
        public Document Open(string fullDocumentName, object openVisible = null)
        {
            var doc = new Document(fullDocumentName);
            Add(doc);
            return doc;
        }
    }

    public class Document : HostDocument
    {
        public Document(string path) : base(path) { PrintManager = new PrintManager(this); }
        public PrintManager PrintManager { get; }
    }

    public class PrintManager
    {
        private readonly Document m_Doc;
        public PrintManager(Document doc) { m_Doc = doc; }
        public object Printer { get; set; }
        public object NumberOfCopies { get; set; } = 1;
        public object ColorMode { get; set; }
        public void SubmitPrint() => m_Doc.PrintPages(Printer as string, Convert.ToInt32(NumberOfCopies), true);
    }
}

namespace MathcadPrime
{
    public class Application
    {
        public object Visible { get; set; }
        public string Version => "9.0";
        public Worksheet Open(string fileName) => new Worksheet(fileName);
        public void Quit() { }
    }

    public class Worksheet : HostDocument
    {
        public Worksheet(string path) : base(path) { }

        // The target's type by its extension: PDF, RTF.
        public void SaveAs(string fileName)
        {
            if (fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
                ExportPdf(fileName);
            else if (fileName.EndsWith(".rtf", StringComparison.OrdinalIgnoreCase))
                SaveText(fileName, true);
            else
                throw new COMException("This stand-in writes PDF and RTF only.", E_CantOpen);
        }
    }
}
