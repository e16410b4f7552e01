using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Shapes;
using Microsoft.Windows.Shell;
using SystemCommands = Microsoft.Windows.Shell.SystemCommands;

namespace Utils.Styles
{
	public class WindowChrome_Style : ResourceDictionary, IComponentConnector, IStyleConnector
    {
        private static WindowChrome_Style s_instance;
        private SolidColorBrush _borderBrushActive;
        private SolidColorBrush _borderBrushInactive;
        private Thickness _borderThickness;
        private SolidColorBrush _captionBrush;
        private double _captionHeight;
        private ImageSource _iconSource;
        private Thickness _iconMargin;
        private double _iconWidth;
        private double _iconHeight;
        private DataTemplate _customCaptionText;
        private bool _contentLoaded;

        public enum WindowKind
        {
            MainWindow = 0,
            ResizeableDialog = 1,
            Dialog = 2
        }

        public enum SizingAction
        {
            North = 3,
            South = 6,
            East = 2,
            West = 1,
            NorthEast = 5,
            NorthWest = 4,
            SouthEast = 8,
            SouthWest = 7
        }

        public WindowChrome_Style()
        {
            _borderBrushActive = Brushes.Orange;
            _borderBrushInactive = Brushes.Black;
            _borderThickness = new Thickness(4, 4, 4, 4);
            _captionBrush = Brushes.Green;
            _captionHeight = 26;
            _iconWidth = double.NaN;
            _iconHeight = double.NaN;
            if (s_instance == null)
            {
                s_instance = this;
                return;
            }
            throw new Exception("Attempt to create more than one instance of Chrome.");
        }

        public static WindowChrome_Style Instance
        {
            get
            {
                if (s_instance == null)
                {
                    s_instance = new WindowChrome_Style();
                }
                return s_instance;
            }
        }

        public SolidColorBrush BorderBrushActive
        {
            set => _borderBrushActive = value;
            get => _borderBrushActive;
        }

        public SolidColorBrush BorderBrushInactive
        {
            set => _borderBrushInactive = value;
            get => _borderBrushInactive;
        }

        public Thickness BorderThickness
        {
            set => _borderThickness = value;
            get => _borderThickness;
        }

        public SolidColorBrush CaptionBrush
        {
            set => _captionBrush = value;
            get => _captionBrush;
        }

        public double CaptionHeight
        {
            set => _captionHeight = value;
            get => _captionHeight;
        }

        public ImageSource IconSource
        {
            set => _iconSource = value;
            get => _iconSource;
        }

        public Thickness IconMargin
        {
            set => _iconMargin = value;
            get => _iconMargin;
        }

        public double IconWidth
        {
            set => _iconWidth = value;
            get => _iconWidth;
        }

        public double IconHeight
        {
            set => _iconHeight = value;
            get => _iconHeight;
        }

        public DataTemplate CustomCaptionText
        {
            set => _customCaptionText = value;
            get => _customCaptionText;
        }

        public event RoutedEventHandler OnHelpClick;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Setup(Window window, WindowKind windowKind)
        {
            try
            {
                Setup1(window, windowKind);
            }
            catch (Exception ex1)
            {
                MessageBox.Show(string.Format(@"Ошибка приложения! {0}", ex1), @"Ошибка", MessageBoxButton.OK, MessageBoxImage.Hand);
                Process.GetCurrentProcess().Kill();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Setup1(Window window, WindowKind windowKind)
        {
            OSVersionInfo.WinVersion VersionNumber = OSVersionInfo.VersionNumber;
            string key;
            if (windowKind == WindowKind.MainWindow)
            {
                key = ((VersionNumber >= OSVersionInfo.WinVersion.Win10) ? "WindowChromeStyleKeyWin10" : "WindowChromeStyleKeyWin7");
            }
            else
            {
                key = ((VersionNumber >= OSVersionInfo.WinVersion.Win10) ? "DialogWindowChromeStyleKeyWin10" : "DialogWindowChromeStyleKeyWin7");
                if (windowKind == WindowKind.Dialog)
                {
                    window.ResizeMode = ResizeMode.NoResize;
                }
            }
            Style style = (Style)Application.Current.Resources[key];
            if (style == null)
            {
                return;
            }
            if (VersionNumber >= OSVersionInfo.WinVersion.Win10)
            {
                var _with1 = new Microsoft.Windows.Shell.WindowChrome()
                {
                    ResizeBorderThickness = BorderThickness,
                    CaptionHeight = CaptionHeight,
                    CornerRadius = new CornerRadius(0),
                    GlassFrameThickness = new Thickness(0),
                    UseAeroCaptionButtons = false
                };
                 Microsoft.Windows.Shell.WindowChrome.SetWindowChrome(window, _with1);
            }
            window.Style = style;
            window.Resources["BorderBrushActive"] = BorderBrushActive;
            window.Resources["BorderBrushInactive"] = BorderBrushInactive;
            window.Resources["BorderThickness"] = BorderThickness;
            window.Resources["CaptionBrush"] = CaptionBrush;
            window.Resources["CaptionHeight"] = CaptionHeight;
            window.Resources["InnerMargin"] = new Thickness(BorderThickness.Left, BorderThickness.Top, BorderThickness.Right, 0.0);
            window.Resources["OuterMargin"] =  new Thickness( 0,CaptionHeight, 0,0);
            if (IconSource != null)
            {
                window.Resources["IconSourceResource"] = IconSource;
            }
            else if (window.Icon != null)
            {
                window.Resources["IconSourceResource"] = window.Icon;
            }
            window.Resources["MarginIconSize"] = IconMargin;
            window.Resources["IconWidthResource"] = IconWidth;
            window.Resources["IconHeightResource"] = IconHeight;
            if (CustomCaptionText != null)
            {
                window.Resources["captionTextDataTemplate"] = CustomCaptionText;
                window.Resources["IconTextVisibity"] = Visibility.Visible;
                window.Resources["HeaderTextTableVisibity"] = Visibility.Collapsed;
            }
            else
            {
                window.Resources["IconTextVisibity"] = Visibility.Collapsed;
                window.Resources["HeaderTextTableVisibity"] = Visibility.Visible;
            }
            window.Resources["EdgeModeChanger"] = ((Func.GetDpiX() < 120) ? EdgeMode.Aliased : EdgeMode.Unspecified);
            window.CommandBindings.Add(new CommandBinding(SystemCommands.CloseWindowCommand, closeWindow));
            window.CommandBindings.Add(new CommandBinding(ApplicationCommands.Help, this._helpCommand));
            window.CommandBindings.Add(new CommandBinding(SystemCommands.MinimizeWindowCommand, this._minimizeCommand));
            window.CommandBindings.Add(new CommandBinding(SystemCommands.MaximizeWindowCommand, this._maximizeCommand));
            window.CommandBindings.Add(new CommandBinding(SystemCommands.ShowSystemMenuCommand, this._showSystemMenuCommand));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ControlBox(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Right)
            {
                Window w = null;
                WindowExtensions.ForWindowFromChild(sender, win => w = win);
                if (w != null)
                {
                    IntPtr windowHandle = WindowExtensions.GetWindowHandle(w);
                    Point screenCursorPosition = Win32.GetScreenCursorPosition();
                    int num = NativeMethods.TrackPopupMenu(NativeMethods.GetSystemMenu(windowHandle, false), 258u, (int)screenCursorPosition.X, (int)screenCursorPosition.Y, 0, windowHandle, IntPtr.Zero);
                    if (num > 0)
                    {
                        NativeMethods.SendMessage(windowHandle, 274, new IntPtr(num), IntPtr.Zero);
                    }
                }
                e.Handled = true;
            }
            else if (e.ChangedButton == MouseButton.Left)
            {
                if (e.ClickCount >= 2)
                {
                    WindowExtensions.ForWindowFromChild(sender, win => SystemCommands.CloseWindow(win));
                }
                else
                {
                    WindowExtensions.ForWindowFromChild(sender, delegate(Window win)
                    {
                        double? num2 = win.Resources["CaptionHeight"] as double?;
                        Thickness? thickness = win.Resources["BorderThickness"] as Thickness?;
                        Point point = win.PointToScreen(new Point(thickness?.Left ?? 5.0, (thickness?.Top ?? 5.0) + (num2 ?? 24.0)));
                        SystemCommands.ShowSystemMenu(win, Func.HighDpiMonitorCorrection(point));
                    });
                }
                e.Handled = true;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _showSystemMenuCommand(object sender, ExecutedRoutedEventArgs e)
        {
            SystemCommands.ShowSystemMenu(sender as Window, Win32.GetScreenCursorPosition());
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _helpCommand(object sender, ExecutedRoutedEventArgs e)
        {
            RoutedEventArgs e2 = e;
            OnHelpClick?.Invoke(sender, e2);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _minimizeCommand(object sender, ExecutedRoutedEventArgs e)
        {
            SystemCommands.MinimizeWindow(sender as Window);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _maximizeCommand(object sender, ExecutedRoutedEventArgs e)
        {
            Window window = sender as Window;
            if (window.WindowState == WindowState.Maximized)
            {
                SystemCommands.RestoreWindow(window);
            }
            else
            {
                SystemCommands.MaximizeWindow(window);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void closeWindow(object sender, ExecutedRoutedEventArgs e)
        {
            SystemCommands.CloseWindow(sender as Window);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void TitleBar(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount > 1)
            {
                WindowExtensions.ForWindowFromTemplate(sender, delegate (Window win)
                {
                    _maximizeCommand(win, null);
                });
            }
            else if (e.LeftButton == MouseButtonState.Pressed)
            {
                WindowExtensions.ForWindowFromTemplate(sender, delegate (Window w)
                {
                    w.DragMove();
                });
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void window_sizingFromAction(IntPtr hwnd, SizingAction direction)
        {
            NativeMethods.SendMessage(hwnd, 274, new IntPtr(61440 + (int)direction), IntPtr.Zero);
            NativeMethods.SendMessage(hwnd, 514, IntPtr.Zero, IntPtr.Zero);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingSouthMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.South);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingNorthMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.North);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingEastMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.East);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingWestMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.West);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingNorthWestMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.NorthWest);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingNorthEastMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.NorthEast);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingSouthEastMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.SouthEast);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _sizingSouthWestMouseDown(object sender, MouseButtonEventArgs e)
        {
            window_sizing(sender, SizingAction.SouthWest);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void window_sizing(object sender, SizingAction dir)
        {
            if (Mouse.LeftButton == MouseButtonState.Pressed)
            {
                WindowExtensions.ForWindowFromTemplate(sender, delegate (Window w)
                {
                    if (w.WindowState == WindowState.Normal)
                    {
                        window_sizingFromAction(WindowExtensions.GetWindowHandle(w), dir);
                    }
                });
            }
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (!_contentLoaded)
            {
                _contentLoaded = true;
                Uri resourceLocator = new Uri("/GlassWindow.Styles;component/Windowchrome_style/windowchrome_style.xaml", UriKind.Relative);
                Application.LoadComponent(this, resourceLocator);
            }
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void IComponentConnector.Connect(int connectionId, object target)
        {
            _contentLoaded = true;
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void IStyleConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                default:
                    return;
                case 1:
                    ((Image)target).MouseDown += ControlBox;
                    return;
                case 2:
                    ((Border)target).MouseLeftButtonDown += TitleBar;
                    return;
                case 3:
                    ((Line)target).MouseDown += _sizingNorthMouseDown;
                    return;
                case 4:
                    ((Line)target).MouseDown += _sizingSouthMouseDown;
                    return;
                case 5:
                    ((Line)target).MouseDown += _sizingWestMouseDown;
                    return;
                case 6:
                    ((Line)target).MouseDown += _sizingEastMouseDown;
                    return;
                case 7:
                    ((Rectangle)target).MouseDown += _sizingNorthWestMouseDown;
                    return;
                case 8:
                    ((Rectangle)target).MouseDown += _sizingNorthEastMouseDown;
                    return;
                case 9:
                    ((Rectangle)target).MouseDown += _sizingSouthWestMouseDown;
                    return;
                case 10:
                    ((Rectangle)target).MouseDown += _sizingSouthEastMouseDown;
                    return;
                case 11:
                    ((Border)target).MouseLeftButtonDown += TitleBar;
                    return;
                case 12:
                    ((Line)target).MouseDown += _sizingNorthMouseDown;
                    return;
                case 13:
                    ((Line)target).MouseDown += _sizingSouthMouseDown;
                    return;
                case 14:
                    ((Line)target).MouseDown += _sizingWestMouseDown;
                    return;
                case 15:
                    ((Line)target).MouseDown += _sizingEastMouseDown;
                    return;
                case 16:
                    ((Rectangle)target).MouseDown += _sizingNorthWestMouseDown;
                    return;
                case 17:
                    ((Rectangle)target).MouseDown += _sizingNorthEastMouseDown;
                    return;
                case 18:
                    ((Rectangle)target).MouseDown += _sizingSouthWestMouseDown;
                    return;
                case 19:
                    ((Rectangle)target).MouseDown += _sizingSouthEastMouseDown;
                    return;
            }
        }
    }
}
