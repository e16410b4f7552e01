// Plain stand-in for OpenOffice/LibreOffice's UNO automation bridge reached by
// CreateObject("com.sun.star.ServiceManager"): the suite's COM bridge can't be had here. It hands out
// the Desktop service and UNO PropertyValue structs; the Desktop opens a file as HostDocument does,
// and its component stores PDF (a *_pdf_Export filter) or RTF (the "Rich Text Format" filter) and
// prints (no view cursor: the helper counts pages through the PDF).
using System;
using System.Linq;
using HostPrograms;

namespace com.sun.star
{
    public class ServiceManager
    {
        public object createInstance(string serviceName)
        {
            if (serviceName == "com.sun.star.frame.Desktop")
                return new Desktop();
            throw new System.Runtime.InteropServices.COMException("Unknown service '" + serviceName + "'.");
        }

        public object Bridge_GetStruct(string structName)
        {
            if (structName == "com.sun.star.beans.PropertyValue")
                return new PropertyValue();
            throw new System.Runtime.InteropServices.COMException("Unknown struct '" + structName + "'.");
        }
    }

    public class PropertyValue
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class Desktop
    {
        public Component loadComponentFromURL(string url, string targetFrameName, int searchFlags, object[] arguments)
            => new Component(new Uri(url).LocalPath);

        public void terminate() { }
    }

    public class Component : HostDocument
    {
        public Component(string path) : base(path) { }
        public string PrinterName { get; private set; }

        private static object Value(object[] args, string name) => args?.OfType<PropertyValue>().FirstOrDefault(p => p.Name == name)?.Value;

        public void storeToURL(string url, object[] arguments)
        {
            string path = new Uri(url).LocalPath, filter = Value(arguments, "FilterName") as string ?? "";
            if (filter.EndsWith("_pdf_Export"))
                ExportPdf(path);
            else if (filter == "Rich Text Format")
                SaveText(path, true);
            else
                throw new System.Runtime.InteropServices.COMException("No filter for '" + url + "'.", E_CantOpen);
        }

        public void setPrinter(object[] printer) => PrinterName = Value(printer, "Name") as string;

        public void Print(object[] options)
            => PrintPages(PrinterName, Convert.ToInt32(Value(options, "CopyCount") ?? 1), Convert.ToBoolean(Value(options, "Collate") ?? true),
                          ParsePages((Value(options, "Pages") as string ?? "").Replace(';', ',')));
    }
}
