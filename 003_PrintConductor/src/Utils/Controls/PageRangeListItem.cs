/*
 * Holds a page-range string and the syntax it is edited with; saving writes only Text, while Clone
 * and Assign carry over both Text and ValidationRule.
 */
namespace Utils.Controls
{
  public class PageRangeListItem : ItemBase
  {
    public string Text { get; set; }

    /// <summary>
    /// The syntax the range is edited with.
    /// </summary>
    public PageRangeComboBox.ValidationRuleType ValidationRule { get; set; }

    public PageRangeListItem()
    {
      // Text starts empty rather than null; ValidationRule keeps its enum default until set.
      Text = "";
    }

    public override void SaveToIni(IniFile ini)
    {
      ini.SetString(Section, Name, Text);
    }

    public override ItemBase Clone()
    {
      PageRangeListItem item = new PageRangeListItem();
      item.Assign(this);
      return item;
    }

    protected override void Assign(ItemBase rhs)
    {
      base.Assign(rhs);

      PageRangeListItem item = rhs as PageRangeListItem;
      if (item != null)
      {
        Text = item.Text;
        ValidationRule = item.ValidationRule;
      }
    }
  }
}
