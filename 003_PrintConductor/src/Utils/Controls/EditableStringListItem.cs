/*
 * Keeps a multi-line text setting and saves each non-blank line as one element of a string list,
 * or an empty string when no line is left.
 */
using System.Linq;

namespace Utils.Controls
{
  public class EditableStringListItem : ItemBase
  {
    public string Text { get; set; }

    public EditableStringListItem()
    {
      Text = "";
    }

    public override void SaveToIni(IniFile ini)
    {
      ini.RemoveEntry(Section, Name);
      // Trimming after the split on '\n' also drops a trailing '\r', so "a\r\n\r\n b " yields the
      // list a, b.
      var subfolders = Text.Split('\n').Select(p => p.Trim()).Where(p => !p.IsNullOrEmpty()).ToList();
      if (!subfolders.IsNullOrEmpty())
        ini.SetStringList(Section, Name, subfolders);
      else
        ini.SetString(Section, Name, "");
    }

    public override ItemBase Clone()
    {
      EditableStringListItem item = new EditableStringListItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      EditableStringListItem item = rhs as EditableStringListItem;
      if (item != null)
      {
        Text = item.Text;
      }
    }
  }

  /// <summary>
  /// Adds no members; it shares all behaviour with its base and differs only by type.
  /// </summary>
  public class FolderStringListItem : EditableStringListItem
  {
  }
}
