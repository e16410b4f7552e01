using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using PrintConductor;
using Utils;
using Xunit;

namespace PrintConductor.Tests
{
  public class ReportTests
  {
    static int FreePort()
    {
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      return port;
    }

    [Fact]
    public void SendReportPostsTheLogCopyToTheReportServer()
    {
      string log = Path.GetTempFileName();
      File.WriteAllText(log, "<p>Printed 3 ok, 1 with errors</p>");
      int port = FreePort();
      using (var server = new HttpListener())
      {
        server.Prefixes.Add("http://localhost:" + port + "/PerformanceReport/");
        server.Start();
        var received = Task.Run(() =>
        {
          var ctx = server.GetContext();
          string body;
          using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
          string result = ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath + " " + body;
          ctx.Response.StatusCode = 200;
          ctx.Response.Close();
          return result;
        });

        var rc = ZenbeZoReport.PostToHTTP(log, "localhost:" + port, "/PerformanceReport/", 7, 0);

        Assert.Equal(ERetcode.rc_Ok, rc);
        Assert.Equal("POST /PerformanceReport/ <p>Printed 3 ok, 1 with errors</p>", received.Result);
      }
      File.Delete(log);
    }

    [Fact]
    public void SendReportFailsWithoutFileOrServer()
    {
      Assert.Equal(ERetcode.rc_FileNotFound, ZenbeZoReport.PostToHTTP(Path.Combine(Path.GetTempPath(), "no-such-report.log"), "localhost", "/PerformanceReport", 7, 0));

      string log = Path.GetTempFileName();
      Assert.Equal(ERetcode.rc_ConnectFailed, ZenbeZoReport.PostToHTTP(log, "localhost:" + FreePort(), "/PerformanceReport", 7, 0));
      File.Delete(log);
    }
  }
}
