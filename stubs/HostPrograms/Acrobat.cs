// Plain stand-in for Adobe Acrobat reached by CreateObject("AcroExch.App") and ("AcroExch.PDDoc"):
// the program can't be had here. A PDDoc reads the PDF with PdfPig (as HostDocument does); its
// JavaScript object's SaveAs writes the text as plain text or RTF and refuses the other formats.
using System;
using System.Runtime.InteropServices;
using HostPrograms;

namespace AcroExch
{
    public class App
    {
        public bool Visible { get; private set; }
        public bool Hide() { Visible = false; return true; }
        public bool Exit() => true;
    }

    public class PDDoc
    {
        private HostDocument m_Doc;

        public bool Open(string fullPath)
        {
            try { m_Doc = new HostDocument(fullPath); }
            catch (COMException) { return false; }
            return true;
        }

        public int GetNumPages() => m_Doc?.PageCount ?? 0;
        public bool Close() { m_Doc = null; return true; }
        public JSObject GetJSObject() => new JSObject(m_Doc);
    }

    public class JSObject
    {
        private readonly HostDocument m_Doc;
        public JSObject(HostDocument doc) { m_Doc = doc; }

        public void SaveAs(string cPath, string cConvID)
        {
            if (cConvID == "com.adobe.acrobat.plain-text" || cConvID == "com.adobe.acrobat.rtf")
                m_Doc.SaveText(cPath, cConvID.EndsWith("rtf"));
            else
                throw new COMException("This stand-in saves text and RTF only.", HostDocument.E_CantOpen);
        }
    }
}
