/*
 * Works like the editable string-list combo box, but adds a folder button that appends a chosen
 * folder path to Text as a new line. Text is saved when the dropdown opens and restored when it
 * closes, unless OK has set m_AcceptFlag; the close handler then clears the flag. DropDown_Opened
 * removes itself from the popup's Opened event, and DropDown_Closed adds it back. This lets the
 * folder button remove it before reopening the dropdown, so the snapshot from the earlier opening
 * is kept. m_DropDown stays null until OnLoaded sets it, and the handlers that use it depend on
 * that.
 */
namespace Utils.Controls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Windows.Controls.Primitives;

    /// <summary>
    /// Interaction logic for FolderStringListComboBox.xaml
    /// </summary>
    public partial class FolderStringListComboBox : UserControl
    {
        #region Constructors ###########################################################################################

        /// <summary>
        /// Initializes a new instance of the FolderStringListComboBox class.
        /// </summary>
        public FolderStringListComboBox()
        {
            this.m_PickerHelper = new ComboBoxPickerHelper();

            this.InitializeComponent();
        }

        #endregion //Constructors

        #region ComboBox Data #####################################################################

        #region Dependency properties

        public static readonly DependencyProperty TextProperty =
          DependencyProperty.Register(
          "Text",
          typeof(string),
          typeof(FolderStringListComboBox),
          new UIPropertyMetadata(string.Empty)
          );

        /// <summary>
        /// OnApplyTemplate copies these brush values into Resources under keys equal to the
        /// property names.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
              DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(FolderStringListComboBox),
              new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xffacacac))));

        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
              DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(FolderStringListComboBox),
              new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060))));

        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
              DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(FolderStringListComboBox),
              new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xfff0f0f0), Func.ToColor(0xffe5e5e5), new Point(0d, 1d), new Point(0d, 0d))));

        #endregion //Dependency properties

        #region ComboBox Data IMPL

        #region Private data

        private TextBox m_EditBox;
        /// <summary>
        /// The combo's PART_Popup, found in OnLoaded; DropDown_Opened is removed from and added
        /// back to its Opened event.
        /// </summary>
        private Popup m_DropDown;
        private ComboBoxPickerHelper m_PickerHelper;
        /// <summary>
        /// Set only by the OK button, then read and cleared in DropDown_Closed, so each close makes
        /// the keep-or-restore decision once.
        /// </summary>
        private bool m_AcceptFlag;
        /// <summary>
        /// Text as it was at the last opening that took a snapshot.
        /// </summary>
        private string m_Text;

        #endregion //Private data

        #region Private methods

        /// <summary>
        /// Template parts can be found only after the template has been applied, so these lookups
        /// run on load.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            m_PickerHelper.Attach(FolderStringListCombo,
                "PART_Popup",
                "PART_ListBox");
            m_EditBox = (FolderStringListCombo.Template.FindName("PART_EditableTextBox", FolderStringListCombo) as TextBox);
            m_DropDown = (FolderStringListCombo.Template.FindName("PART_Popup", FolderStringListCombo) as Popup);
        }

        /// <summary>
        /// Values set on the brush properties after the template has been applied are not copied
        /// into Resources by this method.
        /// </summary>
        public override void OnApplyTemplate()
        {
            this.Resources["ComboBox_Static_Border"] = this.ComboBox_Static_Border;
            this.Resources["ComboBox_Static_Background"] = this.ComboBox_Static_Background;
            this.Resources["ComboBox_Static_Glyph"] = this.ComboBox_Static_Glyph;
        }

        #endregion //Private methods

        #region Public Dependency properties


        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }


        public SolidColorBrush ComboBox_Static_Border
        {
            get
            {
                return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty);
            }
            set
            {
                SetValue(ComboBox_Static_BorderProperty, value);
            }
        }

        public SolidColorBrush ComboBox_Static_Glyph
        {
            get
            {
                return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty);
            }
            set
            {
                SetValue(ComboBox_Static_GlyphProperty, value);
            }
        }

        public LinearGradientBrush ComboBox_Static_Background
        {
            get
            {
                return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty);
            }
            set
            {
                SetValue(ComboBox_Static_BackgroundProperty, value);
            }
        }
        #endregion //Public Dependency properties

        #region Event handling methods

        /// <summary>
        /// Grab the current string list that can be edited, and stop listening until the dropdown closes.
        /// </summary>
        private void DropDown_Opened(object sender, System.EventArgs e)
        {
            // Each opening except the folder button's reopening takes a snapshot, so a cancel
            // restores the text from that opening.
            this.m_Text = Text;
            // Once removed, further Opened events from the popup do not retake the snapshot until
            // DropDown_Closed adds the handler back.
            m_DropDown.Opened -= new System.EventHandler(DropDown_Opened);
        }

        /// <summary>
        /// If the dropdown was closed without the OK flag set,
        /// restore the Text content grabbed when it was opened.
        /// </summary>
        private void DropDown_Closed(object sender, System.EventArgs e)
        {
            // m_AcceptFlag is reset here, so only a close caused by OK keeps the edits.
            if (!m_AcceptFlag)
                Text = m_Text ?? "";
            m_AcceptFlag = false;
            // Removing before adding keeps exactly one subscription; removing a handler that is
            // not subscribed does nothing, so repeated closes never stack duplicates.
            m_DropDown.Opened -= new System.EventHandler(DropDown_Opened);
            m_DropDown.Opened += new System.EventHandler(DropDown_Opened);
        }

        private void OnDropDownOKButtonClick(object sender, RoutedEventArgs e)
        {
            //## Flag that the changes are accepted
            this.m_AcceptFlag = true;
            //## Close the dropdown; updates processed by Dropdown_Closed
            this.FolderStringListCombo.IsDropDownOpen = false;
        }

        private void OnDropDownCancelButtonClick(object sender, RoutedEventArgs e)
        {
            // The dropdown is closed while the flag is still false, so DropDown_Closed restores
            // the snapshot.
            this.FolderStringListCombo.IsDropDownOpen = false;
        }

        #endregion //Event handling methods 

        private void OnFolderButtonClick(object sender, RoutedEventArgs e)
        {
            var sInitialDir = "";
            string sFolder;
            // Shows the folder browser with the main window's handle and an empty initial
            // directory; Text changes only on a true result with a non-empty path.
            var ok = Win32.BrowseForFolderDialog(Application.Current.MainWindow.GetWindowHandle(),
                out sFolder, null, ref sInitialDir, null, null, null, null);
            if (ok)
                if (!sFolder.IsNullOrEmpty())
                {
                    // Trimming spaces, CR and LF from both ends avoids blank lines and doubled
                    // separators; example: Text "X" plus a trailing line break and folder "Y" give
                    // "X", Constants.CR, Constants.LF, "Y", while empty Text gives just "Y".
                    this.Text = this.Text.Trim(' ', '\r', '\n');
                    if (!this.Text.IsNullOrEmpty())
                        this.Text += Constants.CR + Constants.LF;
                    this.Text += sFolder;
                }
            // The dropdown is reopened whether or not a folder was chosen; removing
            // DropDown_Opened first stops the popup's Opened event from replacing the snapshot, so
            // Cancel still restores the text from before any folder was appended.
            m_DropDown.Opened -= new System.EventHandler(DropDown_Opened);
            //## Remove the popanim
            m_DropDown.PopupAnimation = PopupAnimation.None;
            // The animation is off only for this reopen and is set back to Slide afterwards, so
            // normal openings still slide.
            this.FolderStringListCombo.IsDropDownOpen = true;
            m_DropDown.PopupAnimation = PopupAnimation.Slide;
        }

        #endregion //ComboBox IMPL

        #endregion //ComboBox Data
    }
}
