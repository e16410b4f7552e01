/*
 * Holds a numeric setting for an up/down editor with Min, Max, Step and an optional default. Value
 * raises a change notification only when it really changes, FontWeight turns bold once Value
 * differs from a set default, and SaveToIni writes a rounded long when Integer is set, else a
 * float.
 */
using System.Windows;

namespace Utils.Controls
{
  /////////////////////////////////////////////////////////////////////////////
  /////////////////////////////////////////////////////////////////////////////
  //
  // Up/Down/Edit control
  //

  public class UpDownItem : ItemBase
  {
    private decimal _value;

    public decimal Value
    {
      get { return _value; }
      set
      {
        if (_value != value)
        {
          _value = value;
          OnPropertyChanged("Value");
        }
      }
    }

    public decimal Min { get; set; }
    public decimal Max { get; set; }
    public decimal Step { get; set; }
    public bool Integer { get; set; }

    public decimal? DefaultValue { get; set; }

    public FontWeight FontWeight
    {
      get
      {
        // A null DefaultValue means there is no default to compare against, so the weight stays
        // Normal.
        if ((DefaultValue == null) || (Value == DefaultValue))
          return FontWeights.Normal;

        return FontWeights.Bold;
      }
    }

    public override void SaveToIni(IniFile ini)
    {
      // With Integer set, adding 0.5 before the truncating cast rounds the value: 2.5 gives 3 and
      // 2.4 gives 2.
      if (Integer)
        ini.SetLong(Section, Name, (long)(Value + 0.5m));
      else
        ini.SetFloat(Section, Name, Value);
    }

    public override ItemBase Clone()
    {
      UpDownItem item = new UpDownItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      UpDownItem item = rhs as UpDownItem;
      if (item != null)
      {
        Value = item.Value;
        DefaultValue = item.DefaultValue;

        Min = item.Min;
        Max = item.Max;
        Step = item.Step;
        Integer = item.Integer;
      }
    }
  }
}
