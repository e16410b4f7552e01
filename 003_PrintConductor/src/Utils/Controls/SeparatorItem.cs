/*
 * A layout-only item: SaveToIni writes nothing, and Clone copies only base state through Assign.
 */
namespace Utils.Controls
{
  /// <summary>
  /// Seperator
  /// </summary>
  public class SeparatorItem : ItemBase
  {
    public override void SaveToIni(IniFile ini)
    {
    }

    public override ItemBase Clone()
    {
      SeparatorItem item = new SeparatorItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);
    }
  }
}
