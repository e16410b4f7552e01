using System.IO;
using System.Reflection;
using Utils;
using Xunit;

namespace FCUtils.Tests
{
  public class InstallInfoTests
  {
    // The app's InstallationHelper in small: it stores the edition and CfgFlags on install and
    // reads CfgFlags back from the loaded registration file in CheckInstallIntegrity.
    class Registration : InstallInfo
    {
      public Registration(string appName) : base(appName, "", "FCUtilsTests.reg") { }

      public override void OnSave_InstallInfoData(ref InstallInfoData iinfo, IniFile ini)
      {
        iinfo.appType = AppType.atFree;
        iinfo.appEdition = 0x06;
        ini.SetLong("Settings", "CfgFlags", 1);
      }

      public long CfgFlags => iniFile.GetLong("Settings", "CfgFlags", 0, 0);
    }

    [Fact]
    public void RegistrationFileRoundTripsAndAnotherAppsFileIsRefused()
    {
      var path = Path.Combine(Path.GetDirectoryName(typeof(InstallInfo).Assembly.Location), "FCUtilsTests.reg");
      try
      {
        Assert.Equal(ERetcode.rc_Ok, new Registration("PrintConductor").SaveToFile());

        var loaded = new Registration("PrintConductor");
        var data = new InstallInfoData();
        Assert.Equal(ERetcode.rc_Ok, loaded.LoadFromFile(ref data, out string details));
        Assert.Equal(AppType.atFree, data.appType);
        Assert.Equal(0x06UL, data.appEdition);
        Assert.Equal(1, loaded.CfgFlags);

        // The file is encoded with the app's name, so another app reading it gets bad data.
        var other = new InstallInfoData();
        Assert.Equal(ERetcode.rc_BadData, new Registration("OtherApp").LoadFromFile(ref other, out details));
      }
      finally
      {
        File.Delete(path);
      }
    }
  }
}
