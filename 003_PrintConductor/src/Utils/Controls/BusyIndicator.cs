using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Utils.Controls
{
    /// <summary>
    /// An indeterminate progress bar with a caption, shown while a window loads or works. It is
    /// visible from the start; Hide() or IsBusy = false hides it. BusyContent, when set, is shown
    /// in place of TaskDescription.
    /// </summary>
    public class BusyIndicator : UserControl
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register("IsBusy", typeof(bool), typeof(BusyIndicator),
            new PropertyMetadata(true, (d, e) => ((BusyIndicator)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Hidden));
        public static readonly DependencyProperty TaskDescriptionProperty = DependencyProperty.Register("TaskDescription", typeof(string), typeof(BusyIndicator),
            new PropertyMetadata(null, (d, e) => ((BusyIndicator)d).UpdateCaption()));
        public static readonly DependencyProperty BusyContentProperty = DependencyProperty.Register("BusyContent", typeof(object), typeof(BusyIndicator),
            new PropertyMetadata(null, (d, e) => ((BusyIndicator)d).UpdateCaption()));

        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        public string TaskDescription
        {
            get { return (string)GetValue(TaskDescriptionProperty); }
            set { SetValue(TaskDescriptionProperty, value); }
        }

        public object BusyContent
        {
            get { return GetValue(BusyContentProperty); }
            set { SetValue(BusyContentProperty, value); }
        }

        private readonly ContentPresenter caption = new ContentPresenter { HorizontalAlignment = HorizontalAlignment.Center, Margin = new Thickness(4) };

        public BusyIndicator()
        {
            var panel = new StackPanel { VerticalAlignment = VerticalAlignment.Center, Background = Brushes.Transparent };
            panel.Children.Add(caption);
            panel.Children.Add(new ProgressBar { IsIndeterminate = true, Height = 12, MinWidth = 120, Margin = new Thickness(4) });
            Content = panel;
        }

        public void Show()
        {
            IsBusy = true;
        }

        public void Show(string text)
        {
            TaskDescription = text;
            IsBusy = true;
        }

        public void Hide()
        {
            IsBusy = false;
        }

        private void UpdateCaption()
        {
            caption.Content = BusyContent ?? TaskDescription;
        }
    }
}
