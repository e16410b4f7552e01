// Stand-in for ABCpdf 10's object model (WebSupergoo.ABCpdf10.Objects): the catalog's embedded files
// and page list, read from the PDF through PDFsharp. Annotation stamping and text vectorizing are a
// renderer's work and are refused.
using System;
using System.Collections.Generic;
using System.Linq;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;

namespace WebSupergoo.ABCpdf10
{
    public class ObjectSoup
    {
        private readonly Doc m_Doc;
        internal ObjectSoup(Doc doc) { m_Doc = doc; }

        public Objects.Catalog Catalog => new Objects.Catalog(m_Doc);

        public Objects.IndirectObject this[int id] => new Objects.Page(m_Doc, id);
    }
}

namespace WebSupergoo.ABCpdf10.Objects
{
    public class IndirectObject
    {
    }

    public class Catalog : IndirectObject
    {
        private readonly Doc m_Doc;
        internal Catalog(Doc doc) { m_Doc = doc; }

        public Pages Pages => new Pages(m_Doc);

        public Dictionary<string, FileSpecification> GetEmbeddedFiles()
        {
            var res = new Dictionary<string, FileSpecification>();
            var names = m_Doc.Source.Internals.Catalog.Elements.GetDictionary("/Names");
            var tree = names?.Elements.GetDictionary("/EmbeddedFiles");
            if (tree != null) Walk(tree, res);
            return res;
        }

        private static void Walk(PdfDictionary node, Dictionary<string, FileSpecification> res)
        {
            var kids = node.Elements.GetArray("/Kids");
            if (kids != null)
                foreach (var k in kids.Elements)
                    if (Deref(k) is PdfDictionary kd) Walk(kd, res);
            var arr = node.Elements.GetArray("/Names");
            if (arr == null) return;
            for (int i = 0; i + 1 < arr.Elements.Count; i += 2)
            {
                string key = (Deref(arr.Elements[i]) as PdfString)?.Value ?? i.ToString();
                if (Deref(arr.Elements[i + 1]) is PdfDictionary fs && !res.ContainsKey(key))
                    res.Add(key, new FileSpecification(fs));
            }
        }

        internal static PdfItem Deref(PdfItem it) => it is PdfReference r ? r.Value : it;
    }

    public class FileSpecification : IndirectObject
    {
        private readonly PdfDictionary m_Dict;
        internal FileSpecification(PdfDictionary d) { m_Dict = d; }

        public string Uri => m_Dict.Elements.GetString("/UF") is string uf && uf.Length > 0 ? uf : m_Dict.Elements.GetString("/F");

        public EmbeddedFile EmbeddedFile
        {
            get
            {
                var ef = m_Dict.Elements.GetDictionary("/EF");
                var s = ef == null ? null : Catalog.Deref(ef.Elements["/F"] ?? ef.Elements["/UF"]) as PdfDictionary;
                return s?.Stream == null ? null : new EmbeddedFile(s);
            }
        }
    }

    public class EmbeddedFile : IndirectObject
    {
        private readonly PdfDictionary m_Stream;
        private byte[] m_Data;
        internal EmbeddedFile(PdfDictionary s) { m_Stream = s; }

        // True once the stream's filters are undone.
        public bool Decompress()
        {
            try
            {
                m_Data = m_Stream.Stream.UnfilteredValue;
                return m_Data != null;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public byte[] GetData() => m_Data ?? m_Stream.Stream.Value;
    }

    public class Pages : IndirectObject
    {
        private readonly Doc m_Doc;
        internal Pages(Doc doc) { m_Doc = doc; }

        public Page[] GetPageArrayAll() => Enumerable.Range(1, m_Doc.PageCount).Select(n => { m_Doc.PageNumber = n; return new Page(m_Doc, m_Doc.Page); }).ToArray();
    }

    public class Page : IndirectObject
    {
        internal Page(Doc doc, int id) { }

        public Annotation[] GetAnnotations() => throw new NotSupportedException("Annotation appearance is not available in this ABCpdf stand-in.");
        public void VectorizeText() => throw new NotSupportedException("Text vectorizing is not available in this ABCpdf stand-in.");
    }

    public class Annotation : IndirectObject
    {
        public void Stamp() => throw new NotSupportedException("Annotation stamping is not available in this ABCpdf stand-in.");
    }
}

namespace WebSupergoo.ABCpdf10.Operations
{
    public enum PdfConformance { None = 0, PdfA = 1, PdfX = 2 }

    public class PdfConformityOperation : IDisposable
    {
        public PdfConformance Conformance { get; set; }
        public void Save(Doc doc, string path) => throw new NotSupportedException("PDF/A and PDF/X conversion is not available in this ABCpdf stand-in.");
        public void Dispose() { }
    }
}
