/*
 * Shows a modal message box whose layout comes from the window's XAML. Because the constructor is
 * private, the box is reached only through the static Show overloads. Each overload creates a box,
 * presets custom-button text or checkbox text and state where it has them, and calls
 * ShowDialogInternal. That method sets the owner and title, renders the message through SetText,
 * labels or hides the three buttons for the chosen ButtonKind and picks an icon template.
 * ShowDialog then blocks until a click handler stores a Result and closes the window, and that
 * stored value is returned.
 */
using System.IO;
using System.Text;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows;

namespace PrintConductor
{
    public partial class StyledMessageBox : Window
    {
        /// <summary>
        /// The members shared with WPF's MessageBoxButton have the same numeric values, and the two
        /// custom kinds follow YesNo as 5 and 6.
        /// </summary>
        public enum ButtonKind { OK, OKCancel, YesNoCancel = 3, YesNo, CustomButtonClose, CustomButtonCancel };
        /// <summary>
        /// Yes, No and the members before them have the same numeric values as MessageBoxResult;
        /// Close is 9 and CustomButton is 10.
        /// </summary>
        public enum Result { None, OK, Cancel, Yes = 6, No, Close = 9, CustomButton };

        #region Fields

        /// <summary>
        /// This is the label for B1 in the two custom kinds. Only the second Show overload sets it,
        /// so any other caller passing a custom kind gets an empty button.
        /// </summary>
        string customButtonText = "";
        /// <summary>
        /// The starting value is also the answer when the window is closed without B1, B2 or B3,
        /// for example from the title bar.
        /// </summary>
        Result result = Result.Cancel;
        /// <summary>
        /// The click handlers read this to turn a button press into the Result that fits the chosen
        /// layout.
        /// </summary>
        ButtonKind buttonKind;

        #endregion

        #region Public properties

        /// <summary>
        /// Null means there is no checkbox, and Window_Loaded then gives its grid rows zero height.
        /// </summary>
        public string CheckBoxText { get; set; }
        /// <summary>
        /// The checkbox overload of Show reads this back after the dialog has closed.
        /// </summary>
        public bool CheckBoxChecked { get; set; }

        #endregion

        #region Constructor

        /// <summary>
        /// The constructor is private, so instances exist only inside the Show overloads.
        /// </summary>
        private StyledMessageBox()
        {
            ((App)Application.Current).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();
        }

        #endregion

        #region Window load event handler

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Without checkbox text, grid rows 2 and 3 get zero height so they take up no space.
            if(CheckBoxText == null)
            {
                ClientGrid.RowDefinitions[2].Height = new GridLength(0);
                ClientGrid.RowDefinitions[3].Height = new GridLength(0);
            }
            // Show sets the checkbox's text and state after InitializeComponent, when the
            // bindings have already read them, so they are read again here.
            OptionalCheckBox_cbx.GetBindingExpression(ContentControl.ContentProperty)?.UpdateTarget();
            OptionalCheckBox_cbx.GetBindingExpression(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty)?.UpdateTarget();

            SizeToContent = SizeToContent.WidthAndHeight;
            // The text box is given the grid's width minus 20 on each side; for example, a
            // 400-wide grid leaves 360.
            Text_txt.Width = ClientGrid.ActualWidth - 20 - 20;
        }

        #endregion

        #region Public method

        /// <summary>
        /// This is the plain box, with no custom button text and no checkbox.
        /// </summary>
        public static Result Show(string text, string title = "",
                                ButtonKind buttons = ButtonKind.OK, MessageBoxImage image = MessageBoxImage.Asterisk)
        {
            StyledMessageBox box = new StyledMessageBox();
            return(box.ShowDialogInternal(text, title, buttons, image));
        }
        /// <summary>
        /// Like the plain overload, but B1 is labelled with customButtonText, which the
        /// CustomButtonClose and CustomButtonCancel layouts use.
        /// </summary>
        public static Result Show(string text, string customButtonText, string title, ButtonKind buttons, MessageBoxImage image = MessageBoxImage.Asterisk)
        {
            StyledMessageBox box = new StyledMessageBox()
            {
                customButtonText = customButtonText
            };
            return(box.ShowDialogInternal(text, title, buttons, image));
        }
        /// <summary>
        /// The caller's flag seeds the checkbox and gets its state back after the dialog closes,
        /// whatever answer was chosen.
        /// </summary>
        public static Result Show(string checkBoxText, ref bool isCheckBoxChecked, string text, string title,
                                        ButtonKind buttons, MessageBoxImage image = MessageBoxImage.Asterisk)
        {
            StyledMessageBox box = new StyledMessageBox()
            {
                CheckBoxText = checkBoxText,
                CheckBoxChecked = isCheckBoxChecked
            };
            Result boxResult = box.ShowDialogInternal(text, title, buttons, image);
            isCheckBoxChecked = box.CheckBoxChecked;
            return(boxResult);
        }

        /// <summary>
        /// The text is spliced unescaped into a FlowDocument paragraph and parsed as XAML, so
        /// inline elements such as Bold inside it are rendered. Text that is not valid XAML, such
        /// as a bare ampersand or less-than sign, makes XamlReader throw, and the catch shows it
        /// literally instead.
        /// </summary>
        private void SetText(string text)
        {
            // Line breaks, spaces and tabs should be retained. Else they will be automatically deleted.
            try
            {
                string xaml = "<FlowDocument xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\">" +
                            "<Paragraph xml:space=\"preserve\">" +
                            text +
                            "</Paragraph></FlowDocument>";

                using(MemoryStream stream = new MemoryStream(Encoding.Unicode.GetBytes(xaml)))
                {
                    stream.Position = 0;
                    // Only a parsed FlowDocument replaces the current document; any other root
                    // leaves the document unchanged.
                    if(XamlReader.Load(stream) is FlowDocument document)
                    {
                        Text_txt.Document = document;
                    }
                }
            }
            catch
            {
                // The run is appended to the existing document, so the raw text is shown character
                // for character, markup included.
                Text_txt.Document.Blocks.Add(new Paragraph(new Run(text)));
            }

            // Set the text background to the window background
            Text_txt.Background = Background;
        }

        /// <summary>
        /// Only the right margin changes, and the other sides keep their XAML values. Callers pass
        /// 10 between buttons and 20 after the last visible one.
        /// </summary>
        static void SetupButton(Button button, string text, double margin)
        {
            button.Content = text;
            Thickness thickness = button.Margin;
            thickness.Right = margin;
            button.Margin = thickness;
        }

        Result ShowDialogInternal(string text, string title, ButtonKind buttons, MessageBoxImage image)
        {
            // When none is set, WPF makes the first window created the MainWindow. A box shown
            // before any other window is therefore its own MainWindow, cannot own itself, and is
            // centred on the screen instead.
            if(Application.Current.MainWindow == this)
            {
                WindowStartupLocation = WindowStartupLocation.CenterScreen;
            }
            else
            {
                Owner = Application.Current.MainWindow;
            }

            Title = title;

            SetText(text);

            buttonKind = buttons;
            switch(buttonKind)
            {
                case ButtonKind.OK:
                    {
                        // The single OK button is also the cancel button, so pressing Escape
                        // clicks it and the result is OK rather than Cancel.
                        SetupButton(B1_btn, Utils.Localization.T._("OK", ""), 20);
                        B1_btn.IsCancel = true;
                        B2_btn.Visibility = Visibility.Collapsed;
                        B3_btn.Visibility = Visibility.Collapsed;
                        break;
                    }
                case ButtonKind.OKCancel:
                    {
                        SetupButton(B1_btn, Utils.Localization.T._("OK", ""), 10);
                        SetupButton(B2_btn, Utils.Localization.T._("Cancel", ""), 20);
                        B2_btn.IsCancel = true;
                        B3_btn.Visibility = Visibility.Collapsed;
                        break;
                    }
                // This is the only layout that does not collapse B3, which is why B3's handler
                // simply returns Cancel.
                case ButtonKind.YesNoCancel:
                    {
                        SetupButton(B1_btn, Utils.Localization.T._("Yes", ""), 10);
                        SetupButton(B2_btn, Utils.Localization.T._("No", ""), 10);
                        SetupButton(B3_btn, Utils.Localization.T._("Cancel", ""), 20);
                        B3_btn.IsCancel = true;
                        break;
                    }
                case ButtonKind.YesNo:
                    {
                        SetupButton(B1_btn, Utils.Localization.T._("Yes", ""), 10);
                        SetupButton(B2_btn, Utils.Localization.T._("No", ""), 20);
                        B2_btn.IsCancel = true;
                        B3_btn.Visibility = Visibility.Collapsed;
                        break;
                    }
                case ButtonKind.CustomButtonClose:
                    {
                        SetupButton(B1_btn, customButtonText, 10);
                        // A NaN width lets the button size itself to the custom text, with 8 units
                        // of padding on the left and right.
                        B1_btn.Width = double.NaN;
                        B1_btn.Padding = new Thickness(8, 0, 8, 0);
                        SetupButton(B2_btn, Utils.Localization.T._("Close", ""), 20);
                        B2_btn.IsCancel = true;
                        B3_btn.Visibility = Visibility.Collapsed;
                        break;
                    }
                case ButtonKind.CustomButtonCancel:
                    {
                        SetupButton(B1_btn, customButtonText, 10);
                        B1_btn.Width = double.NaN;
                        B1_btn.Padding = new Thickness(8, 0, 8, 0);
                        SetupButton(B2_btn, Utils.Localization.T._("Cancel", ""), 20);
                        B2_btn.IsCancel = true;
                        B3_btn.Visibility = Visibility.Collapsed;
                        break;
                    }
            }

            // Error and Stop share Hand's value, Warning shares Exclamation's and Information
            // shares Asterisk's, so they pick the same templates. None leaves the icon template
            // unset.
            switch(image)
            {
                case MessageBoxImage.Hand:
                    {
                        Icon_icn.ContentTemplate = Resources["_X5p6yN91aNy"] as DataTemplate;
                        break;
                    }
                case MessageBoxImage.Question:
                    {
                        Icon_icn.ContentTemplate = Resources["_RRbzybcKo4"] as DataTemplate;
                        break;
                    }
                case MessageBoxImage.Exclamation:
                    {
                        Icon_icn.ContentTemplate = Resources["_UUipAFMZIw"] as DataTemplate;
                        break;
                    }
                case MessageBoxImage.Asterisk:
                    {
                        Icon_icn.ContentTemplate = Resources["_h4Kpg8lUPn"] as DataTemplate;
                        break;
                    }
            }

            // This blocks until a handler calls Close. The result then holds that handler's
            // choice, or the initial Cancel if the window was closed another way.
            ShowDialog();
            return(result);
        }

        #endregion

        #region Private methods

        /// <summary>
        /// B1 is the affirmative button in every layout: OK, Yes or the custom button.
        /// </summary>
        void B1_btn_Click(object sender, RoutedEventArgs e)
        {
            switch(buttonKind)
            {
                case ButtonKind.OK: { result = Result.OK; break; }
                case ButtonKind.OKCancel: { result = Result.OK; break; }
                case ButtonKind.YesNoCancel: { result = Result.Yes; break; }
                case ButtonKind.YesNo: { result = Result.Yes; break; }
                case ButtonKind.CustomButtonClose: { result = Result.CustomButton; break; }
                case ButtonKind.CustomButtonCancel: { result = Result.CustomButton; break; }
                default: { result = Result.OK; break; }
            }
            Close();
        }

        /// <summary>
        /// In the custom layouts B2 returns Close under CustomButtonClose but Cancel under
        /// CustomButtonCancel, matching its label.
        /// </summary>
        void B2_btn_Click(object sender, RoutedEventArgs e)
        {
            switch(buttonKind)
            {
                case ButtonKind.OK: { result = Result.Cancel; break; }
                case ButtonKind.OKCancel: { result = Result.Cancel; break; }
                case ButtonKind.YesNoCancel: { result = Result.No; break; }
                case ButtonKind.YesNo: { result = Result.No; break; }
                case ButtonKind.CustomButtonClose: { result = Result.Close; break; }
                case ButtonKind.CustomButtonCancel: { result = Result.Cancel; break; }
                default: { result = Result.Cancel; break; }
            }
            Close();
        }

        void B3_btn_Click(object sender, RoutedEventArgs e)
        {
            result = Result.Cancel;
            Close();
        }

        #endregion
    }
}
