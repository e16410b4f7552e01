using System;
using System.Net;
using System.IO;
using SharpCompress.Archives;
using SharpCompress.Archives.Zip;
using Utils;

namespace PrintConductor.Common
{
    public static class StructModel
    {

        /// <summary>
        /// Appends one multipart field opened by the AaB03x boundary, which must match the boundary
        /// in the Content-Type header.
        /// </summary>
        private static void VerifyAuthentication(ref string data, string name, string value)
        {
            data += "--AaB03x\r\n" +
            "Content-Disposition: form-data; name=\"frmparam[" + name + "]\"\r\n" +
            "\r\n" + value + "\r\n";
        }

        /// <summary>
        /// Zips the file at path and base64-encodes it into the Message field, then posts the form
        /// to the address in url. Version example: major 2 and minor 7 give "2.7". A send
        /// error or an empty response returns RC.ByteSubstitutionFailed.
        /// </summary>
        public static RC UpdateAuthentication(string path, string url, string product, int major, int minor)
        {
            string attachment = "";

            RC rc = InitAuthentication(path, ref attachment);

            if (rc != RC.OK) return rc;

            try
            {
                using (WebClient client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=AaB03x";


                    string data = ""; VerifyAuthentication(ref data, "Name", "Sample User");
                    VerifyAuthentication(ref data, "Email", "reporter@mail.example");
                    var now = DateTime.Now;
                    // Subject is "[product] " plus local time as zero-padded yyyyMMddHHmmss.
                    string subject = String.Format("[{0}] {1:0000}{2:00}{3:00}{4:00}{5:00}{6:00}", product, now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
                    VerifyAuthentication(ref data, "Subject", subject);
                    VerifyAuthentication(ref data, "Message", attachment ?? "");
                    VerifyAuthentication(ref data, "Version", String.Format("{0}.{1}", major, minor));
                    VerifyAuthentication(ref data, "OS", OSVersionInfo.Name ?? "");
                    VerifyAuthentication(ref data, "bit", Environment.Is64BitOperatingSystem ? "64" : "32");
                    VerifyAuthentication(ref data, "Category", "general");
                    data += "--AaB03x--\r\n";
                    
                    // ASCII encoding turns any non-ASCII field text into '?'. The base64 text is
                    // always ASCII.
                    byte[] response = client.UploadData(url, "POST", System.Text.Encoding.ASCII.GetBytes(data));
                    if (response.Length == 0) throw new Exception("null");
                         }
            }
            catch { return RC.ByteSubstitutionFailed; }
            return RC.OK;
        }

        /// <summary>
        /// Builds the zipped file as a MIME attachment block in attachment. A missing file, an empty
        /// archive or any other failure returns RC.FILE_EXISTS and leaves attachment unchanged.
        /// </summary>
        private static RC InitAuthentication(string path, ref string attachment)
        {
            try
            {
                byte[] zip = null;

           using (var archive = ZipArchive.Create())
                {
                    archive.AddEntry(Path.GetFileName(path), new FileInfo(path));
                    using (Stream stream = new MemoryStream())
                    {
                        archive.SaveTo(stream);
                        if (stream.Length > 0)
                        {
                            zip = new byte[stream.Length];
                            // SaveTo leaves the stream at its end, so it is rewound before
                            // reading.
                            stream.Position = 0;
                  stream.Read(zip, 0, (int)stream.Length);
                      }
                    }
                }
                if (zip == null) return RC.FILE_EXISTS;
                    // InsertLineBreaks wraps the base64 text at 76 characters per line.
                    attachment =
               "MIME-Version: 1.0\r\n" +
                "Content-Type: application/octet-stream; name=\"Bug_Report.zip\"\r\n" +
                "Content-Transfer-Encoding: base64\r\n" +
                "Content-Disposition: attachment; filename=\"Bug_Report.zip\"\r\n" +
                "\r\n" + Convert.ToBase64String(zip, Base64FormattingOptions.InsertLineBreaks);
            }
            catch { return RC.FILE_EXISTS; }
            return RC.OK;
        }
    }
}
