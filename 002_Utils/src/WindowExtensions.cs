/*
 * WPF window helpers. ShowInvisible shows and at once hides a window while it is minimised and off
 * the taskbar, then restores both settings, so the window gets its native handle without staying
 * visible. ForWindowFromChild and ForWindowFromTemplate find the Window that owns an element and
 * run an action on it.
 */
using System;

using SharpCompress.Common;

using System.Windows;
using System.Windows.Media;
using System.Windows.Interop;

namespace Utils
{
    public static class WindowExtensions
    {
        public static void ShowInvisible(this Window window)
        {
            bool ShowInTaskbar = window.ShowInTaskbar;
            WindowState ws = window.WindowState;
            
            window.ShowInTaskbar = false;
            window.WindowState = WindowState.Minimized;

            window.Show(); window.Hide();
            window.ShowInTaskbar = ShowInTaskbar; window.WindowState = ws;
        }

        ///<summary>find window for current wpf element</summary><example>someWpfElement.ForWindowFromChild(window => { window???.Close(); });</example>
        public static void ForWindowFromChild(this object childDependencyObject, Action<Window> action)
        {
            DependencyObject d = childDependencyObject as DependencyObject;
            // The starting element itself is never tested, only its ancestors; an argument that is
            // not a DependencyObject does nothing.
            while (d != null)
            {
                d = VisualTreeHelper.GetParent(d);
                Window w = d as Window;
                if (w != null)
                {
                    action.Invoke(w);
                    break;
                }
            }
        }

        ///<summary>find window for current wpf element</summary>
        ///<example>buttonElementFromControlTemplate.ForWindowFromTemplate(window => { window???.Close(); });</example>
        public static void ForWindowFromTemplate(this object templateFrameworkElement, Action<Window> action)
        {
            // The cast throws if the argument is not a FrameworkElement. A TemplatedParent that is
            // not a Window is ignored.
            Window w = ((FrameworkElement)templateFrameworkElement).TemplatedParent as Window;
            if (w != null)
                action.Invoke(w);
        }

        public static IntPtr GetWindowHandle(this Window window)
        {
            System.Windows.Interop.WindowInteropHelper helper = new System.Windows.Interop.WindowInteropHelper(window);
            // The handle is IntPtr.Zero until the window's native handle exists, for example
            // before Show or ShowInvisible.
            return helper.Handle;
        }
    }
}
