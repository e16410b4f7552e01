/*
 * Edits two strings of a Mapping, the interpreter and the singleton, through the Header and Text
 * properties. The constructor copies both values in, and only the OK handler copies them back to
 * the task. A single macro tree feeds the rich text editor in three ways: its names are registered
 * after the XAML loads, the editor's context menu can get an "Add macros" submenu, and a button
 * opens a standalone menu. Every menu route inserts the chosen macro through MacroMenuItem_Click.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Utils.Controls;
using System.Linq;

namespace PrintConductor.Schemes {
  public partial class Account : Window {
    /// <summary>
    /// Tree of macro menu entries. Item1 is the label shown to the user; only the last two labels
    /// skip localization. Item2 is either a macro string, which makes a clickable leaf, or a nested
    /// Tuple&lt;string, object&gt;[], which makes a submenu. Null elements sit between groups of
    /// entries and are passed unchanged to ContextMenuMacrosHelper. The same array drives name
    /// registration and both menus, so an entry added here appears in all three places.
    /// </summary>
    Tuple<string, object>[] m_Macros = {
      Tuple.Create(Utils.Localization.T._("Filename"), (object)new Tuple<string, object>[]{
        Tuple.Create(Utils.Localization.T._("Source file name"),(object)"SrcFileName"),
        Tuple.Create(Utils.Localization.T._("Regular expression of source file name"),(object)new Tuple<string,object>[]{
          Tuple.Create(Utils.Localization.T._("Take digits from the beginning"),(object)"SrcFileName(\"^(\\d+)\")"),
          Tuple.Create(Utils.Localization.T._("Take digits from the end"),(object)"SrcFileName(\"(\\d+)$\")"),
          Tuple.Create(Utils.Localization.T._("Take any first 10 symbols", "Context: Any first 10 symbols"),(object)"SrcFileName(\"^(.{1,10})\")"),
          Tuple.Create(Utils.Localization.T._("Take any symbols after dash", "Context: Any symbols after dash"),(object)"SrcFileName(\"-(.*)\")"),
          Tuple.Create(Utils.Localization.T._("Cut \"quick brown fox\" from filename", "Context: Cut substring \"[custom text]\" https://en.wikipedia.org/wiki/The_quick_brown_fox_jumps_over_the_lazy_dog"),(object)"SrcFileName(\"(.*)quick brown fox(.*)\")"),
          Tuple.Create(Utils.Localization.T._("Cut one character"),(object)"SrcFileName(\"^.{1}(.*?)$\")")
        }),
        Tuple.Create(Utils.Localization.T._("Source file extension"),(object)"SrcFileExt"),
        Tuple.Create(Utils.Localization.T._("Source file folder"),(object)"SrcFileFolder"),
        Tuple.Create(Utils.Localization.T._("Source file folder name"),(object)"SrcFileFolderName"),
        Tuple.Create(Utils.Localization.T._("Source file path"),(object)"SrcFileFullpath"),
        Tuple.Create(Utils.Localization.T._("Source file path, 1-st part"),(object)"SrcFileFullpath(1)"),
        Tuple.Create(Utils.Localization.T._("Source file path, 2-nd part"),(object)"SrcFileFullpath(2)"),
        Tuple.Create(Utils.Localization.T._("Source file path, 3-rd part"),(object)"SrcFileFullpath(3)"),
        Tuple.Create(Utils.Localization.T._("Source file type"),(object)"SrcFileType"),
        null,
        Tuple.Create(Utils.Localization.T._("Container name"),(object)"ContainerName")
      }),
      Tuple.Create(Utils.Localization.T._("File attributes"),(object)new Tuple<string, object>[]{
        Tuple.Create(Utils.Localization.T._("Source file date"),(object)"SrcFileDate"),
        Tuple.Create(Utils.Localization.T._("Source file time"),(object)"SrcFileTime"),
        null,
        Tuple.Create(Utils.Localization.T._("Source file author"),(object)"Author"),
        Tuple.Create(Utils.Localization.T._("Source file creator"),(object)"Creator"),
        Tuple.Create(Utils.Localization.T._("Source file custom text"),(object)"CustomText"),
      }),
      null,
      Tuple.Create(Utils.Localization.T._("User name"),(object)"User"),
      Tuple.Create(Utils.Localization.T._("Computer name"),(object)"Computer"),
      null,
      Tuple.Create(Utils.Localization.T._("Date/Time"),(object)new Tuple<string, object>[]{
        Tuple.Create(Utils.Localization.T._("Full date"),(object)"Date*LocalDate*"),
        Tuple.Create(Utils.Localization.T._("Year"),(object)"Date(yyyy)"),
        Tuple.Create(Utils.Localization.T._("Month"),(object)"Date(MM)"),
        Tuple.Create(Utils.Localization.T._("Day"),(object)"Date(dd)"),
        null,
        Tuple.Create(Utils.Localization.T._("Full time"),(object)"Time*LocalTime*"),
        Tuple.Create(Utils.Localization.T._("Hour"),(object)"Time(HH)"),
        Tuple.Create(Utils.Localization.T._("Minute"),(object)"Time(mm)"),
        Tuple.Create(Utils.Localization.T._("Second"),(object)"Time(ss)"),
        Tuple.Create(Utils.Localization.T._("Millisecond"),(object)"Time(ms)"),
      }),
      null,
      Tuple.Create("Printed", (object)"printed"),
      Tuple.Create("Last print time", (object)"lastprinttime"),
    };
    /// <summary>
    /// The mapping being edited. It is read only in the constructor and written only on OK.
    /// </summary>
    Classes.Mapping m_Task;

    string m_Header;
    public string Header {
      get { return m_Header; }
      set { this.m_Header = value; }
    }
    string m_Text;
    public string Text {
      get { return m_Text; }
      set { this.m_Text = value; }
    }

    public Account(Classes.Mapping task) {
      m_Task = task;
      Header = task.interpreter;
      Text = task.singleton;
      (Application.Current as IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
      InitializeComponent();
      // This must follow InitializeComponent, because RichText_edt is created when the XAML loads
      // and is null before that.
      ContextMenuMacrosHelper.AddMacroNamesTo(RichText_edt.AddMacroName, m_Macros);
    }

    /// <summary>
    /// Writes both edited strings back, then closes with a true DialogResult. This is the only path
    /// that changes m_Task.
    /// </summary>
    private void Ok_btn_Click(object sender, RoutedEventArgs e) {
      m_Task.interpreter = Header;
      m_Task.singleton = Text;
      DialogResult = true;
      Close();
    }

    /// <summary>
    /// Extends the editor's context menu only when its Tag is the string "empty". A null Tag or any
    /// other value leaves the menu as it is.
    /// </summary>
    void RichText_edt_ContextMenuOpening(object sender, ContextMenuEventArgs e) {
      var txt = sender as RichTextBoxWithMacros;
      if (txt != null) {
        var t = txt.ContextMenu.Tag as string;
        if (t != null && t == "empty") {
          var mi = new MenuItem { Header = Utils.Localization.T._("Add macros") };
          txt.ContextMenu.Items.Add(mi);
          ContextMenuMacrosHelper.AddMacrosToContextMenu(mi.Items,
            m_Macros, MacroMenuItem_Click);
        }
      }
    }

    /// <summary>
    /// Leaf items carry their macro string in Tag. Items with no string Tag are ignored. The macro
    /// is passed through ReplaceToLocalPattern before it goes into the editor, and it replaces the
    /// current selection or goes in at the caret.
    /// </summary>
    private void MacroMenuItem_Click(object sender, RoutedEventArgs e) {
      var menuItem = sender as MenuItem;
      if (menuItem != null) {
        var s = menuItem.Tag as string;
        if (s != null) {
          RichText_edt.InsertMacroAtSelectionOrCaretPosition(ContextMenuMacrosHelper.ReplaceToLocalPattern(s));
        }
      }
    }

    /// <summary>
    /// Builds a new menu on every click from a ToArray copy of the macro tree, so nothing from an
    /// earlier click is reused.
    /// </summary>
    private void AddMacros_btn_Click(object sender, RoutedEventArgs e) {
      var cm = new ContextMenu();
      ContextMenuMacrosHelper.AddMacrosToContextMenu(cm.Items, m_Macros.ToArray(), MacroMenuItem_Click);
      // The menu opens just below the button that raised the click.
      cm.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
      cm.PlacementTarget = sender as UIElement;
      cm.IsOpen = true;
    }
  }
}
