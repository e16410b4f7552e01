using System;
using System.IO;
using System.Net;
using System.Text;
using SharpCompress.Archives;
using SharpCompress.Archives.Zip;
using Utils;

namespace PrintConductor
{
    public static class ZenbeZoReport
    {
        private static void ForgotAdvisor(ref string asset, string ord, string field)
        {

            // Each part must start with the boundary named in the Content-Type header, or the
            // server cannot split the fields.
            asset += "--AaB03x\r\nContent-Disposition: form-data; name=\"frmparam[" + ord + "]\"" + "\r\n\r\n" + field + "\r\n";
        }

        public static ERetcode PostToHTTP(string init, string cust, string dir, int sum_pol2,  int insert_CALLER3At)
        {
            string reg = "";
             
            // The attachment is built before any network call, so an unreadable or missing file
            // returns early without sending a request.
            ERetcode rc = ComputeAdvisor(init, out reg);

            if (rc != ERetcode.rc_Ok) return rc;

            try
            {
                using (WebClient http = new WebClient())
                {
                    http.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=AaB03x";
                    string data = "";
                    ForgotAdvisor(ref data, "Name", "Jonh Due");
                    ForgotAdvisor(ref data, "Email", "reporter@mail.example");
                    DateTime now = DateTime.Now;
                    // The timestamp is fourteen zero-padded digits in local time, e.g. hour 9 and
                    // minute 5 become "0905".
                    var subject = $"[{dir}] {now.Year:0000}{now.Month:00}{now.Day:00}{now.Hour:00}{now.Minute:00}{now.Second:00}";
                    ForgotAdvisor(ref data, "Subject", subject);
                    ForgotAdvisor(ref data, "Message", reg == null ? "" : reg);
                    // This gives major.minor, e.g. 3 and 12 become "3.12".
                    ForgotAdvisor(ref data, "Version", string.Format("{0}.{1}", sum_pol2, insert_CALLER3At));
                    ForgotAdvisor(ref data, "OS", Utils.OSVersionInfo.Name == null ? "" : Utils.OSVersionInfo.Name);
                    ForgotAdvisor(ref data, "bit", Environment.Is64BitOperatingSystem ? "64" : "32");
                    ForgotAdvisor(ref data, "Category", "general");
                    data += "--AaB03x--\r\n";
                    // ASCII encoding turns any non-ASCII character in a field into '?'.
                    byte[] response = http.UploadData(cust, "POST", Encoding.ASCII.GetBytes(data));
                    // An empty reply counts as failure, and the catch below maps every exception
                    // to rc_HttpError.
                    if (response.Length == 0) throw new Exception("null");
                }
            }
            catch
            {
                return ERetcode.rc_HttpError;
            }

            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Zips the file at task in memory and returns it in reg as a base64 MIME attachment. Every
        /// failure returns rc_UndefinedError with reg set to "".
        /// </summary>
        static ERetcode ComputeAdvisor(string task, out string reg)
        {
            try
            {
                byte[] zip_buf = null;
                using (var archive = ZipArchive.Create())
                {
                    archive.AddEntry(Path.GetFileName(task), new FileInfo(task));
                    using (Stream stream = new MemoryStream())
                    {
                        archive.SaveTo(stream);
                        if (stream.Length > 0)
                        {
                            zip_buf = new byte[stream.Length];
                            stream.Position = 0;
                            stream.Read(zip_buf, 0, (int)stream.Length);
                        }
                    }
                }

                if (zip_buf == null)
                {
                    reg = "";
                    return ERetcode.rc_UndefinedError;
                }

                // InsertLineBreaks wraps the base64 text every 76 characters.
                reg = "MIME-Version: 1.0\r\nContent-Type: application/octet-stream; " +
                      "name=\"Bug_Report.zip\"\r\nContent-Transfer-Encoding: base64\r\nContent-Disposition: attachment; " +
                      "filename=\"Bug_Report.zip\"\r\n\r\n" +
                      Convert.ToBase64String(zip_buf, Base64FormattingOptions.InsertLineBreaks);
            }
            catch
            {
                reg = "";
                return ERetcode.rc_UndefinedError;
            }

            return ERetcode.rc_Ok;
        }
    }
}
