using System;
using System.IO;
using System.Net;
using Utils;

namespace PrintConductor
{
    /// <summary>
    /// Sends a report file (the copy of the log that StatisticError's "Send report" makes) to the
    /// report server by HTTP POST. The server is the "ReportServer" setting (IniSettings), which
    /// points at this machine unless the INI names another.
    /// </summary>
    public static class ZenbeZoReport
    {
        public static ERetcode PostToHTTP(string filepath, string server, string page, int verMajor, int verMinor)
        {
            if (!File.Exists(filepath))
                return ERetcode.rc_FileNotFound;

            string url = (server.Contains("://") ? server : "http://" + server).TrimEnd('/') + page;
            try
            {
                var request                 = (HttpWebRequest)WebRequest.Create(url);
                request.Method              = "POST";
                request.ContentType         = "text/html; charset=utf-8";
                request.UserAgent           = string.Format("{0}/{1}.{2}", PrintCommon.Constants.AppName, verMajor, verMinor);
                request.Headers.Add("X-Report-File", Path.GetFileName(filepath));

                byte[] body                 = File.ReadAllBytes(filepath);
                request.ContentLength       = body.Length;
                using (var rs = request.GetRequestStream())
                    rs.Write(body, 0, body.Length);

                using (var response = (HttpWebResponse)request.GetResponse())
                    return (int)response.StatusCode < 300 ? ERetcode.rc_Ok : ERetcode.rc_HttpError;
            }
            catch (WebException ex)
            {
                return ex.Response != null ? ERetcode.rc_HttpError : ERetcode.rc_ConnectFailed;
            }
            catch (Exception)
            {
                return ERetcode.rc_InetError;
            }
        }
    }
}
