using System;
using System.Windows;

namespace TaskLauncher
{
    /// <summary>
    /// The task process. The app starts it as "TaskProcessor &lt;host window&gt; &lt;1|0&gt;": the
    /// handle of the app's message window, then whether this process shows its window. Its
    /// MainWindow answers the app's messages until the app sends WM_RELEASE_ALL.
    /// </summary>
    public partial class App : Application
    {
        void Application_Startup(object sender, StartupEventArgs e)
        {
            long host = 0;
            if (e.Args.Length > 0)
                long.TryParse(e.Args[0], out host);
            // Started without a host, the window shows: nothing else could end the process.
            bool visible = host == 0 || (e.Args.Length > 1 && e.Args[1] == "1");

            var w = new MainWindow(new IntPtr(host));
            MainWindow = w;
            if (visible)
                w.Show();
            w.Start();
        }
    }
}
