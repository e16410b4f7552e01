using System.Collections.Generic;
using Utils;
using Xunit;
using Column = PrintConductor.Common.FileListColumn;

namespace PrintConductor.Tests
{
  public class CustomColumnTests
  {
    static Column Col(string name, Column.Type kind, int width, string header = null, string info = null)
    {
      return new Column { m_Watcher = name, _Container = kind, _Comparator = true, _Algo = false, _Exception = width, utils = 3, @base = header, issuer = info };
    }

    [Fact]
    public void ColumnListIsSavedAndReadBack()
    {
      var ini = new IniFile();
      var columns = new List<Column>
      {
        Col("Name", Column.Type.Regular, 120),
        Col("CustomText(1)", Column.Type.CustomText, 80, "Client"),
        Col("CustomInfo(2)", Column.Type.CustomInfo, 60, "Order", "{OrderNo}"),
      };
      Column.PrepareThread(ini, "Interface", "Columns", columns);

      var read = Column.AddThread(ini, "Interface", "Columns", null);

      Assert.Equal(3, read.Count);
      for (int i = 0; i < 3; i++)
        Assert.True(columns[i].ConcatThread(read[i]), columns[i].m_Watcher);
    }

    [Fact]
    public void LegacyPairsAreUnpackedUntilTheFirstIncompletePair()
    {
      var ini = new IniFile();
      ini.SetString("Interface", "Columns", "CustomText(1)", 0);
      ini.SetULong("Interface", "Columns", 0x4000F3, 1);
      ini.SetString("Interface", "Columns", "Date", 2);
      ini.SetULong("Interface", "Columns", 0, 3);
      ini.SetString("Interface", "Columns", "Size", 4);

      var read = Column.AddThread(ini, "Interface", "Columns", null);

      Assert.Equal(2, read.Count);
      Assert.Equal(Column.Type.CustomText, read[0]._Container);
      Assert.True(read[0]._Algo);
      Assert.True(read[0]._Comparator);
      Assert.Equal(60, read[0]._Exception);
      Assert.Equal(16, read[0].utils);
      Assert.Equal(Column.Type.Regular, read[1]._Container);

      var defaults = new List<Column> { Col("Name", Column.Type.Regular, 100) };
      Assert.Same(defaults, Column.AddThread(new IniFile(), "Interface", "Columns", defaults));
    }
  }
}
