// Plain stand-in for OpenOffice/LibreOffice's UNO automation bridge reached by
// CreateObject("com.sun.star.ServiceManager"): the suite's COM bridge can't be had here. It hands out
// the Desktop service and UNO PropertyValue structs; the Desktop opens a file only as far as
// HostDocument does.
using System;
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
        public HostDocument loadComponentFromURL(string url, string targetFrameName, int searchFlags, object[] arguments)
            => new HostDocument(new Uri(url).LocalPath);

        public void terminate() { }
    }
}
