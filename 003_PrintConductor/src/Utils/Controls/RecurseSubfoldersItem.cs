/*
 * Saves two settings in one Section: the recurse flag under Name and a list of subfolder exclusion
 * masks under the key held in en_SubfolderExcludeMasks. The masks come from multi-line text split
 * into trimmed, non-blank lines, and Assign copies the flag, the text and the key.
 */
using System.Linq;

namespace Utils.Controls
{
  /////////////////////////////////////////////////////////////////////////////
  /////////////////////////////////////////////////////////////////////////////
  //
  // Recurse subfolders config item
  //

  public class RecurseSubfoldersItem : ItemBase
  {
    public bool RecurseSubfolders { get; set; }

    public string SubfolderExcludeMasks { get; set; }

    /// <summary>
    /// Key for the mask list, used in place of Name for every mask write in SaveToIni.
    /// </summary>
    public string en_SubfolderExcludeMasks;

    public override void SaveToIni(IniFile ini)
    {
      ini.SetBool(Section, Name, RecurseSubfolders);
      ini.RemoveEntry(Section, en_SubfolderExcludeMasks);
      // For example "*.tmp\n\n old " gives the list *.tmp, old; text that is all blank writes an
      // empty string instead.
      var subfolderExclusionMasks = SubfolderExcludeMasks.Split('\n').Select(p => p.Trim()).Where(p => !p.IsNullOrEmpty()).ToList();
      if (!subfolderExclusionMasks.IsNullOrEmpty())
        ini.SetStringList(Section, en_SubfolderExcludeMasks, subfolderExclusionMasks);
      else
        ini.SetString(Section, en_SubfolderExcludeMasks, "");
    }

    public override ItemBase Clone()
    {
      RecurseSubfoldersItem item = new RecurseSubfoldersItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      RecurseSubfoldersItem item = rhs as RecurseSubfoldersItem;
      if (item != null)
      {
        RecurseSubfolders = item.RecurseSubfolders;
        SubfolderExcludeMasks = item.SubfolderExcludeMasks;
        en_SubfolderExcludeMasks = item.en_SubfolderExcludeMasks;
      }
    }
  }
}
