/*
 * Dialog that edits one column's header and rich text, where the text can contain macros picked
 * from a fixed menu tree. The tree is an array of label/payload pairs in which a string payload is
 * the macro inserted and a nested array is a submenu. The constructor copies the column's values
 * into properties and registers the tree's macro names with the editor. Both the context menu and
 * the Add Macro button build menus from the same tree, and clicking an item inserts its macro at
 * the caret. The column is changed only when OK is clicked.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using PrintConductor.Visitors;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for CustomInfoDialog.xaml
    /// </summary>

    public partial class Decorator : Window
    {

#pragma warning disable 0162
        /// <summary>
        /// Each entry pairs a localized label with either a macro string or a nested Tuple array
        /// for a submenu, and null entries sit between groups. In a regex macro, ^(\\d+) captures
        /// the leading digits, so a file named 123report gives 123.
        /// </summary>
        private Tuple<string, Object>[] macros = new Tuple<string, Object>[]
        {
			new Tuple<string, Object>(Utils.Localization.T._("Filename"),
			new Tuple<string, Object>[] {
				new Tuple<string, Object>(Utils.Localization.T._("Source file name"), "SrcFileName"),
				new Tuple<string, Object>(Utils.Localization.T._("Regular expression of source file name"),
				new Tuple<string, Object>[] {
					new Tuple<string, Object>(Utils.Localization.T._("Take digits from the beginning"), "SrcFileName(\"^(\\d+)\")"),
					new Tuple<string, Object>(Utils.Localization.T._("Take digits from the end"), "SrcFileName(\"(\\d+)$\")"),
					new Tuple<string, Object>(Utils.Localization.T._("Take any first 10 symbols", "Context: Any first 10 symbols"), "SrcFileName(\"^(.{1,10})\")"),
					new Tuple<string, Object>(Utils.Localization.T._("Take any symbols after dash", "Context: Any symbols after dash"), "SrcFileName(\"-(.*)\")"),
					new Tuple<string, Object>(Utils.Localization.T._("Cut \"quick brown fox\" from filename", "Context: Cut substring \"[custom text]\" https://en.wikipedia.org/wiki/The_quick_brown_fox_jumps_over_the_lazy_dog"), "SrcFileName(\"(.*)quick brown fox(.*)\")"),
					new Tuple<string, Object>(Utils.Localization.T._("Cut one character"), "SrcFileName(\"^.{1}(.*?)$\")"),
				}),
				new Tuple<string, Object>(Utils.Localization.T._("Source file extension"), "SrcFileExt"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file folder"), "SrcFileFolder"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file folder name"), "SrcFileFolderName"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file path"), "SrcFileFullpath"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file path, 1-st part"), "SrcFileFullpath(1)"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file path, 2-nd part"), "SrcFileFullpath(2)"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file path, 3-rd part"), "SrcFileFullpath(3)"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file type"), "SrcFileType"),
                null,
				new Tuple<string, Object>(Utils.Localization.T._("Container name"), "ContainerName"),
			}),
			new Tuple<string, Object>(Utils.Localization.T._("File attributes"),
			new Tuple<string, Object>[] {
				new Tuple<string, Object>(Utils.Localization.T._("Source file date"), "SrcFileDate"),
				new Tuple<string, Object>(Utils.Localization.T._("Source file time"), "SrcFileTime"),
				null,
				new Tuple<string, Object>(Utils.Localization.T._("Source file author"), "Author"),
                new Tuple<string, Object>(Utils.Localization.T._("Source file creator"), "Creator"),
                new Tuple<string, Object>(Utils.Localization.T._("Source file custom text"), "CustomText"),
			}),
			null,
			new Tuple<string, Object>(Utils.Localization.T._("User name"), "User"),
			new Tuple<string, Object>(Utils.Localization.T._("Computer name"), "Computer"),
			null,
			new Tuple<string, Object>(Utils.Localization.T._("Date/Time"),
			new Tuple<string, Object>[] {
				new Tuple<string, Object>(Utils.Localization.T._("Full date"), "Date*LocalDate*"),
				new Tuple<string, Object>(Utils.Localization.T._("Year"), "Date(yyyy)"),
				new Tuple<string, Object>(Utils.Localization.T._("Month"), "Date(MM)"),
				new Tuple<string, Object>(Utils.Localization.T._("Day"), "Date(dd)"),
				null,
				new Tuple<string, Object>(Utils.Localization.T._("Full time"), "Time*LocalTime*"),
				new Tuple<string, Object>(Utils.Localization.T._("Hour"), "Time(HH)"),
				new Tuple<string, Object>(Utils.Localization.T._("Minute"), "Time(mm)"),
				new Tuple<string, Object>(Utils.Localization.T._("Second"), "Time(ss)"),
				new Tuple<string, Object>(Utils.Localization.T._("Millisecond"), "Time(ms)"),
			}),
			null,
			new Tuple<string, Object>("Printed", "printed"),
			new Tuple<string, Object>("Last print time", "lastprinttime"),
        };
#pragma warning restore 0162

        /// <summary>
        /// Column being edited; it receives Header and Text back only in Ok_Click, so closing the
        /// dialog any other way leaves it unchanged.
        /// </summary>
        private FileListColumn info;
        private string header;
        private string text;

        public string Header
        {
            get { return this.header; }
            set { this.header = value; }
        }

        /// <summary>
        /// Working copy of the column's issuer field.
        /// </summary>
        public string Text
        {
            get { return this.text; }
            set { this.text = value; }
        }

        public Decorator(FileListColumn res)
        {
            // Values are copied before InitializeComponent so they already exist when the window's
            // components are created.
            this.info = res;
            this.Header = res.@base;
            this.Text = res.issuer;

            (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
            this.InitializeComponent();

            // Registers every macro name in the tree with the editor, using the same array that
            // feeds the menus.
            Utils.Controls.ContextMenuMacrosHelper.AddMacroNamesTo(this.RichText_edt.AddMacroName, this.macros);
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // Writes both edited values back before DialogResult is set, so the caller sees the
            // new values as soon as ShowDialog returns true.
            this.info.@base = Header;
            this.info.issuer = Text;
            this.DialogResult = true;
            this.Close();
        }

        private void RichText_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Acts only when the editor's context menu carries the "empty" tag; it then appends an
            // "Add macros" item whose submenu is built from the macro tree.
            if (sender is Utils.Controls.RichTextBoxWithMacros)
            {
                var v = ((sender as Utils.Controls.RichTextBoxWithMacros).ContextMenu.Tag as string);
                if (v != null && v == "empty")
                {
                    var x = new MenuItem() { Header = Utils.Localization.T._("Add macros") };
                    (sender as Utils.Controls.RichTextBoxWithMacros).ContextMenu.Items.Add(x);
                    Utils.Controls.ContextMenuMacrosHelper.AddMacrosToContextMenu(x.Items, this.macros, Macro_Click);
                }
            }
        }

        private void Macro_Click(object sender, RoutedEventArgs e)
        {
            // Only items whose Tag is a string insert anything; the macro text is converted with
            // ReplaceToLocalPattern before it goes in at the selection or caret.
            if (sender is MenuItem)
            {
                string o;
                if ((o = (sender as MenuItem).Tag as string) != null)
                    this.RichText_edt.InsertMacroAtSelectionOrCaretPosition(Utils.Controls.ContextMenuMacrosHelper.ReplaceToLocalPattern(o));
            }
        }

        private void AddMacro_Click(object sender, RoutedEventArgs e)
        {
            // A new popup is built on every click and placed directly below the button that raised
            // the event.
            ContextMenu o1 = new ContextMenu();
            Utils.Controls.ContextMenuMacrosHelper.AddMacrosToContextMenu(o1.Items, this.macros.ToArray(), Macro_Click);
            o1.Placement = PlacementMode.Bottom;
            o1.PlacementTarget = sender as UIElement;
            o1.IsOpen = true;
        }
    }
}
