// Stand-in for Microsoft.Windows.Shell (the WPF Shell Integration Library), which no package
// serves: the members WindowChrome_Style calls, handed on to the WindowChrome and SystemCommands
// that WPF 4.5 took over from that library.
using System.Windows;
using System.Windows.Input;

namespace Microsoft.Windows.Shell
{
    /// <summary>
    /// Client-area chrome of a window: WPF's own WindowChrome under the library's name.
    /// </summary>
    public class WindowChrome : System.Windows.Shell.WindowChrome
    {
        protected override Freezable CreateInstanceCore()
        {
            return new WindowChrome();
        }
    }

    /// <summary>
    /// The caption-button commands and actions, done by WPF's SystemCommands.
    /// </summary>
    public static class SystemCommands
    {
        public static RoutedCommand CloseWindowCommand => System.Windows.SystemCommands.CloseWindowCommand;
        public static RoutedCommand MinimizeWindowCommand => System.Windows.SystemCommands.MinimizeWindowCommand;
        public static RoutedCommand MaximizeWindowCommand => System.Windows.SystemCommands.MaximizeWindowCommand;
        public static RoutedCommand ShowSystemMenuCommand => System.Windows.SystemCommands.ShowSystemMenuCommand;

        public static void CloseWindow(Window window) => System.Windows.SystemCommands.CloseWindow(window);
        public static void MinimizeWindow(Window window) => System.Windows.SystemCommands.MinimizeWindow(window);
        public static void MaximizeWindow(Window window) => System.Windows.SystemCommands.MaximizeWindow(window);
        public static void RestoreWindow(Window window) => System.Windows.SystemCommands.RestoreWindow(window);
        public static void ShowSystemMenu(Window window, Point screenLocation) => System.Windows.SystemCommands.ShowSystemMenu(window, screenLocation);
    }
}
