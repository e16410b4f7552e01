/*
 * Hosts an editable combo box whose dropdown edits the Text string, with OK and Cancel buttons
 * deciding whether the edits stay. DropDown_Opened clears the accept flag and takes a snapshot of
 * Text. The OK handler sets the flag and closes the dropdown, while the Cancel handler only closes
 * it. DropDown_Closed then puts the snapshot back unless the flag is set. Once loaded, the control
 * attaches a ComboBoxPickerHelper to the combo's popup and list box template parts, and when its
 * template is applied it copies three brush properties into its own resources.
 */
namespace Utils.Controls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for EditableStringListComboBox.xaml
    /// </summary>
    public partial class EditableStringListComboBox : UserControl
    {
        #region Constructors ###########################################################################################

        /// <summary>
        /// Initializes a new instance of the EditableStringListComboBox class.
        /// </summary>
        public EditableStringListComboBox()
        {
            // The helper is created here but attached only in OnLoaded, once the combo's template
            // parts can be found.
            this.m_PickerHelper = new ComboBoxPickerHelper();

            this.InitializeComponent();
        }

        #endregion //Constructors

        #region ComboBox Data #####################################################################

        #region Dependency properties

        /// <summary>
        /// The edited text; DropDown_Closed writes the m_Text snapshot back into it when the edits
        /// are not accepted.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
          DependencyProperty.Register(
          "Text",
          typeof(string),
          typeof(EditableStringListComboBox),
          new UIPropertyMetadata(string.Empty)
          );

        /// <summary>
        /// The three brush properties are copied by OnApplyTemplate into Resources under keys equal
        /// to the property names.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
              DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(EditableStringListComboBox),
              new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xffacacac))));

        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
              DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(EditableStringListComboBox),
              new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060))));

        /// <summary>
        /// In relative brush coordinates the default gradient runs from the start point (0,1) at
        /// the bottom, in the first colour, to the end point (0,0) at the top.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
              DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(EditableStringListComboBox),
              new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xfff0f0f0), Func.ToColor(0xffe5e5e5), new Point(0d, 1d), new Point(0d, 0d))));

        #endregion //Dependency properties

        #region ComboBox Data IMPL

        #region Private data

        private TextBox m_EditBox;
        private ComboBoxPickerHelper m_PickerHelper;
        /// <summary>
        /// True means OK was pressed and the edits are kept.
        /// </summary>
        private bool m_AcceptFlag;
        /// <summary>
        /// Snapshot of Text taken when the dropdown opens, written back when the dropdown closes
        /// without OK.
        /// </summary>
        private string m_Text;

        #endregion //Private data

        #region Private methods

        /// <summary>
        /// FindName on the combo's template finds parts only after that template has been applied,
        /// so the lookups run at load time and not in the constructor.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            m_PickerHelper.Attach(EditableStringListCombo,
                "PART_Popup",
                "PART_ListBox");
            m_EditBox = (EditableStringListCombo.Template.FindName("PART_EditableTextBox", EditableStringListCombo) as TextBox);
        }

        /// <summary>
        /// Copies the current brush values so that resource lookups by these keys resolve to them;
        /// values set on the properties after this call are not copied again here.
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
        /// Resetting the flag on each opening stops an OK from an earlier session from carrying
        /// over to this one.
        /// </summary>
        private void DropDown_Opened(object sender, System.EventArgs e)
        {
            this.m_AcceptFlag = false;
            this.m_Text = Text;
        }

        /// <summary>
        /// Example: Text is "A" when opened and is edited to "A B"; after Cancel the flag is still
        /// false and Text goes back to "A", while after OK it stays "A B".
        /// </summary>
        private void DropDown_Closed(object sender, System.EventArgs e)
        {
            //## If the dropdown was closed using OK, don't change the Text content.
            if (!m_AcceptFlag)
                Text = m_Text ?? "";
        }

        private void OnDropDownOKButtonClick(object sender, RoutedEventArgs e)
        {
            //## Flag that the changes are accepted
            this.m_AcceptFlag = true;
            //## Close the dropdown; updates processed by Dropdown_Closed
            this.EditableStringListCombo.IsDropDownOpen = false;
        }

        /// <summary>
        /// The dropdown is closed without setting the flag, so DropDown_Closed restores the
        /// snapshot.
        /// </summary>
        private void OnDropDownCancelButtonClick(object sender, RoutedEventArgs e)
        {
            this.EditableStringListCombo.IsDropDownOpen = false;
        }

        #endregion //Event handling methods

        #endregion //ComboBox IMPL

        #endregion //ComboBox Data
    }
}
