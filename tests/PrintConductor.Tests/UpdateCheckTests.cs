using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using PrintConductor.Structs;
using Utils;
using Xunit;

namespace PrintConductor.Tests
{
  public class UpdateCheckTests
  {
    [Fact]
    public void UpdateDialogReadsVersionNotesAndAddressFromTheVersionXml()
    {
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      using (var server = new HttpListener())
      {
        server.Prefixes.Add("http://localhost:" + port + "/");
        server.Start();
        Task.Run(() =>
        {
          var ctx = server.GetContext();
          byte[] xml = Encoding.UTF8.GetBytes("<Product><Version><Number>7,1</Number><UpdateURL>http://localhost/get?a=1</UpdateURL>" +
            "<Language><en><ReleaseNotes><p>Faster printing</p></ReleaseNotes></en></Language></Version></Product>");
          ctx.Response.OutputStream.Write(xml, 0, xml.Length);
          ctx.Response.Close();
        });

        var version = new UpdateInfo(7, 0);
        Assert.True(version.DownloadVersionXml("http://localhost:" + port + "/version.xml", "test", new Logger()));
        Assert.True(version.NewVersionAvailable());
        Assert.True(version.GetNewVersion(out string number, out _));
        Assert.Equal("7.1", number);
        Assert.True(version.DecodeVersionXML());
        Assert.Contains("<p>Faster printing</p>", version.Schema);
        Assert.Equal("http://localhost/get?a=1", version.GetVersionTag("/Product/Version/UpdateURL"));
      }
    }
  }
}
