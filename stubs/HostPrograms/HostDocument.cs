// Plain stand-in for a document opened in a host program (Word, PowerPoint, Publisher, CorelDRAW,
// SolidWorks, Solid Edge, OpenOffice) that can't be had here. It is made from the helper's own
// input: the file must be there, or opening fails as the program's automation does with a COM
// error. Laying out, converting or printing a document is the host program's work: a stand-in
// document offers only closing.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace HostPrograms
{
    public class HostDocument
    {
        // The HRESULT Office gives for a file it can't find or open.
        internal const int E_FileNotFound = unchecked((int)0x800A1066);

        public HostDocument(string path)
        {
            if (!File.Exists(path))
                throw new COMException("The file '" + path + "' could not be found.", E_FileNotFound);
            FullName = Path.GetFullPath(path);
        }

        public string FullName { get; }
        public bool Saved { get; set; } = true;
        public bool Closed { get; private set; }

        public void Close(object saveChanges = null, object originalFormat = null, object routeDocument = null) { Closed = true; }
    }

    // Settings the helpers write before opening a file: kept, and read back as written.
    public class HostSettings
    {
        public object WarnBeforeSavingPrintingSendingMarkup { get; set; }
        public object BackgroundSave { get; set; }
        public object SavePropertiesPrompt { get; set; }
        public object PromptUpdateStyle { get; set; }
        public object ConfirmConversions { get; set; }
        public object DoNotPromptForConvert { get; set; }
        public object UpdateFieldsAtPrint { get; set; }
        public object UpdateLinksAtPrint { get; set; }
        public void Unload(bool removeFromList) { }
        public void DisableAutoMacros(bool disable) { }
    }
}
