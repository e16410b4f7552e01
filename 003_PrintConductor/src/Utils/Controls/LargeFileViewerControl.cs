using System.Windows.Controls;
using System.Windows.Media;

namespace Utils.Controls
{
    /// <summary>
    /// Read-only, scrollable monospaced text view for log and data files.
    /// </summary>
    public class LargeFileViewerControl : TextBox
    {
        public LargeFileViewerControl()
        {
            IsReadOnly = true;
            FontFamily = new FontFamily("Consolas, Courier New");
            HorizontalScrollBarVisibility = ScrollBarVisibility.Auto;
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
        }
    }
}
