/*
 * Holds the string typed into a password text box and passes it as is to SetString under Section
 * and Name; Clone copies it through Assign.
 */
namespace Utils.Controls
{
  /////////////////////////////////////////////////////////////////////////////
  /////////////////////////////////////////////////////////////////////////////
  //
  // Text box for entering passwords
  //

  public class PasswordEditItem : ItemBase
  {
    /// <summary>
    /// There is no initializer, so Value stays null until it is set or copied by Assign.
    /// </summary>
    public string Value { get; set; }

    public override void SaveToIni(IniFile ini)
    {
      ini.SetString(Section, Name, Value);
    }

    public override ItemBase Clone()
    {
      PasswordEditItem item = new PasswordEditItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      PasswordEditItem item = rhs as PasswordEditItem;
      if (item != null)
      {
        Value = item.Value;
      }
    }
  }
}
