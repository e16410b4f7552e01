/*
 * Ends the running processes of a fixed list of applications by looking up each one's executable
 * file name through the AppsInfo base and passing those names to Win32.KillProcessedByNames.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace Utils
{
    public class KnownAppsCleaner : AppsInfo
    {
        public List<AppId> apps = new List<AppId>
        {
            AppId.Word,
            AppId.Excel,
            AppId.PowerPoint,
            AppId.Outlook,
            AppId.Publisher,
            AppId.Visio,
            AppId.CorelDRAW
        };
        public List<String> processNames = new List<string>();
        public List<string> killedNames = new List<string>();

        private void CollectInfo()
        {
            foreach (var app in apps)
            {
                var info = GetAppInfo(app);
                if (info != null)
                    processNames.Add(System.IO.Path.GetFileName(info.exePath));
            }
        }

        public int KillAll()
        {
            // Names are collected only while the list is empty, so later calls reuse them;
            // killedNames is passed along to the kill call, whose count is returned.
            if (processNames.IsEmpty())
                CollectInfo();
            return Win32.KillProcessedByNames(processNames, killedNames);
        }
    }
}
