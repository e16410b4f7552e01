/*
 * Holds one decimal setting, written as a float under Section and Name; Clone makes a new item and
 * copies into it through Assign.
 */
using System.Windows;

namespace Utils.Controls
{
  /////////////////////////////////////////////////////////////////////////////
  /////////////////////////////////////////////////////////////////////////////
  //
  // Up/Down/Edit control
  //

  public class DecimalItem : ItemBase
  {
    public decimal Value { get; set; }

    public override void SaveToIni(IniFile ini)
    {
      ini.SetFloat(Section, Name, Value);
    }

    public override ItemBase Clone()
    {
      DecimalItem item = new DecimalItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      // When rhs is not a DecimalItem only the base state is copied and Value keeps its current
      // value.
      DecimalItem item = rhs as DecimalItem;
      if (item != null)
      {
        Value = item.Value;
      }
    }
  }
}
