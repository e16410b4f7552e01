// Plain stand-ins for CorelDRAW, SolidWorks and Solid Edge reached by CreateObject("CorelDRAW.Application"),
// CreateObject("SldWorks.Application") and the ProgId "SolidEdge.Application": the programs can't be
// had here. They open a file only as far as HostDocument does.
using System.Collections.Generic;
using HostPrograms;

namespace CorelDRAW
{
    public class Application
    {
        public bool Visible { get; set; }
        public int StartupMode { get; set; }
        public HostDocument OpenDocument(string fileName, int codePage = 0) => new HostDocument(fileName);
        public void Quit() { }
    }
}

namespace SldWorks
{
    public class Application
    {
        public bool Visible { get; set; }
        public HostDocument ActiveDoc { get; private set; }

        public HostDocument OpenDoc6(string fileName, int type, int options, string configuration, ref int errors, ref int warnings)
            => ActiveDoc = new HostDocument(fileName);

        public bool LoadFile2(string fileName, string argString)
        {
            ActiveDoc = new HostDocument(fileName);
            return true;
        }

        public void CloseAllDocuments(bool includeUnsaved) { ActiveDoc = null; }
        public void ExitApp() { }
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

    public class Documents : List<HostDocument>
    {
        public HostDocument Open(string fileName, object docTemplate = null, object linkFolder = null, object readOnly = null, object importOptions = null, object updateLinks = null)
        {
            var doc = new HostDocument(fileName);
            Add(doc);
            return doc;
        }
    }
}
