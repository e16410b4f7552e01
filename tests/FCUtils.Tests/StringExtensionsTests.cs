using Utils;
using Xunit;

namespace FCUtils.Tests
{
  public class StringExtensionsTests
  {
    [Fact]
    public void ScanReadsNumbersByFormat()
    {
      var values = "210x297 mm".Scan("%dx%d mm");

      Assert.Equal(new object[] { 210, 297 }, values.ToArray());
    }
  }
}
