using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using SharpCompress.Archives.Zip;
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

    // The address as StatistisSuccess's "Send report" makes it from the ReportServer setting.
    static string Address(string reportServer) => "http://" + reportServer + "/PerformanceReport";

    [Fact]
    public void SendReportPostsTheZippedLogCopyToTheReportServer()
    {
      string log = Path.GetTempFileName();
      File.WriteAllText(log, "Printed 3 ok, 1 with errors");
      int port = FreePort();
      using (var server = new HttpListener())
      {
        server.Prefixes.Add("http://localhost:" + port + "/");
        server.Start();
        var received = Task.Run(() =>
        {
          var ctx = server.GetContext();
          string body;
          using (var r = new StreamReader(ctx.Request.InputStream, Encoding.ASCII)) body = r.ReadToEnd();
          var result = Tuple.Create(ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath + " " + ctx.Request.ContentType, body);
          byte[] ok = Encoding.ASCII.GetBytes("ok");
          ctx.Response.OutputStream.Write(ok, 0, ok.Length);
          ctx.Response.Close();
          return result;
        });

        Assert.Equal(ERetcode.rc_Ok, ZenbeZoReport.PostToHTTP(log, Address("localhost:" + port), "/PerformanceReport", 7, 0));

        Assert.Equal("POST /PerformanceReport multipart/form-data; boundary=AaB03x", received.Result.Item1);
        string body2 = received.Result.Item2;
        Assert.Contains("name=\"frmparam[Version]\"\r\n\r\n7.0\r\n", body2);
        Assert.EndsWith("name=\"frmparam[Category]\"\r\n\r\ngeneral\r\n--AaB03x--\r\n", body2);
        const string field = "name=\"frmparam[Message]\"\r\n\r\n";
        string message = body2.Substring(body2.IndexOf(field) + field.Length);
        message = message.Substring(0, message.IndexOf("\r\n--AaB03x"));
        Assert.StartsWith("MIME-Version: 1.0\r\n", message);
        byte[] zip = Convert.FromBase64String(message.Substring(message.IndexOf("\r\n\r\n") + 4));
        using (var archive = ZipArchive.Open(new MemoryStream(zip)))
        {
          var entry = archive.Entries.Single();
          Assert.Equal(Path.GetFileName(log), entry.Key);
          using (var r = new StreamReader(entry.OpenEntryStream())) Assert.Equal("Printed 3 ok, 1 with errors", r.ReadToEnd());
        }
      }
      File.Delete(log);
    }

    [Fact]
    public void SendReportFailsWhenNoReportServerAnswers()
    {
      string log = Path.GetTempFileName();
      Assert.Equal(ERetcode.rc_HttpError, ZenbeZoReport.PostToHTTP(log, Address("localhost:" + FreePort()), "/PerformanceReport", 7, 0));
      File.Delete(log);
    }

    [Fact]
    public void WithUniqueLogOffTheNextSessionWritesOnInTheLogOfTheSameName()
    {
      // The UniqueLog setting off, as IniSettings hands it to the app log, and a next session's
      // log of the same name. The log is opened as Setup opens it (its header reads Windows).
      string name = "append-" + Guid.NewGuid().ToString("N") + ".log";
      var log = new LogEx { UniqueContent = false, Filename = name };
      Assert.True(log.Open(""));
      string path = log.Path;
      log.Info("first session");
      log.Close();
      Assert.True(log.Open(""));
      log.Info("second session");
      log.Close();
      string text = File.ReadAllText(path);
      File.Delete(path);
      Assert.Contains("first session", text);
      Assert.Contains("second session", text);
    }
  }
}
