// Plain stand-ins for Microsoft Word, PowerPoint and Publisher reached by CreateObject("Word.Application"),
// CreateObject("PowerPoint.Application") and CreateObject("Publisher.Application"): the programs
// can't be had here. They take the settings the helpers write and open a file only as far as
// HostDocument does.
using System.Collections.Generic;
using HostPrograms;

namespace Word
{
    public class Application
    {
        public bool Visible { get; set; }
        public string Version => "16.0";
        public object DisplayAlerts { get; set; }
        public object FeatureInstall { get; set; }
        public object AutomationSecurity { get; set; }
        public bool DisplayDocumentInformationPanel { get; set; }
        public HostSettings Options { get; } = new HostSettings();
        public HostSettings AddIns => Options;
        public HostSettings WordBasic => Options;
        public Documents Documents { get; } = new Documents();
        public void Quit(object saveChanges = null) { }
    }

    public class Documents : List<HostDocument>
    {
        public HostDocument Open(string fileName, object confirmConversions = null, object readOnly = null, object addToRecentFiles = null, object passwordDocument = null,
                                 object passwordTemplate = null, object revert = null, object writePasswordDocument = null, object writePasswordTemplate = null,
                                 object format = null, object encoding = null, object visible = null, object openAndRepair = null, object documentDirection = null,
                                 object noEncodingDialog = null, object xmlTransform = null)
        {
            var doc = new HostDocument(fileName);
            Add(doc);
            return doc;
        }

        public HostDocument OpenNoRepairDialog(string fileName, object confirmConversions = null, object readOnly = null, object addToRecentFiles = null, object passwordDocument = null,
                                               object passwordTemplate = null, object revert = null, object writePasswordDocument = null, object writePasswordTemplate = null,
                                               object format = null, object encoding = null, object visible = null, object openAndRepair = null, object documentDirection = null,
                                               object noEncodingDialog = null, object xmlTransform = null)
            => Open(fileName);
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

    public class Presentations : List<HostDocument>
    {
        public HostDocument Open(string fileName, object readOnly = null, object untitled = null, object withWindow = null)
        {
            var doc = new HostDocument(fileName);
            Add(doc);
            return doc;
        }
    }
}

namespace Publisher
{
    public class Application
    {
        public string Version => "16.0";
        public Window ActiveWindow { get; } = new Window();
        public HostDocument ActiveDocument { get; private set; }
        public HostDocument Open(string fileName, object readOnly = null, object addToRecentFiles = null, object saveChanges = null) => ActiveDocument = new HostDocument(fileName);
        public void Quit() { }
    }

    public class Window
    {
        public bool Visible { get; set; }
    }
}
