namespace Utils.Controls
{
  /// <summary>
  /// List of fields that cannot be changed by the user. Used to load the complete list of configuration fields
  /// even if the user edit dialog does not support editing of all these fields.
  /// </summary>
  public class NonEditableItem : ItemBase
  {
    /// <summary>
    /// Holds a raw entry that is written back unchanged, so fields with no editor survive a save.
    /// </summary>
    public IniFile.Entry Entry { get; set; }

    public override void SaveToIni(IniFile ini)
    {
      ini.SetEntry(Section, Entry);
    }

    public override ItemBase Clone()
    {
      NonEditableItem item = new NonEditableItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      NonEditableItem item = rhs as NonEditableItem;
      if (item != null)
      {
        // A new Entry is made so the clone does not share its entry with the source and edits stay
        // separate.
        Entry = new IniFile.Entry();
        Entry.Assign(item.Entry);
      }
    }
  }
}
