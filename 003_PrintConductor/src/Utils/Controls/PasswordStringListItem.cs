/*
 * Splits multi-line Text into trimmed, non-blank lines and saves them as a string list, or as an
 * empty string when none remain; Clone copies Text through Assign.
 */
using System.Linq;

namespace Utils.Controls
{
  public class PasswordStringListItem : ItemBase
  {
    public string Text { get; set; }

    public PasswordStringListItem()
    {
      Text = "";
    }

    public override void SaveToIni(IniFile ini)
    {
      // The entry is removed before either write, so each save begins with no entry for this Name.
      ini.RemoveEntry(Section, Name);
      var subfolders = Text.Split('\n').Select(p => p.Trim()).Where(p => !p.IsNullOrEmpty()).ToList();
      if (!subfolders.IsNullOrEmpty())
        ini.SetStringList(Section, Name, subfolders);
      else
        ini.SetString(Section, Name, "");
    }

    public override ItemBase Clone()
    {
      PasswordStringListItem item = new PasswordStringListItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      PasswordStringListItem item = rhs as PasswordStringListItem;
      if (item != null)
      {
        Text = item.Text;
      }
    }
  }
}
