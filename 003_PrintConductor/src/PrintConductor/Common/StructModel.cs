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
        private static void VerifyAuthentication(ref string value, string pol, string serv)
        {
            value += "--AaB03x\r\n" +
            "Content-Disposition: form-data; name=\"frmparam[" + pol + "]\"\r\n" +
            "\r\n" + serv + "\r\n";
        }

        /// <summary>
        /// Zips the file at info and base64-encodes it into the Message field, then posts the form
        /// to the address in pol. Version example: flagsparam2 2 and no__pol3 7 give "2.7". A send
        /// error or an empty response returns RC.ByteSubstitutionFailed.
        /// </summary>
        public static RC UpdateAuthentication(string info, string pol, string dir, int flagsparam2, int no__pol3)
        {
            string strB64Fileto = "";

            RC rc = InitAuthentication(info, ref strB64Fileto);

            if (rc != RC.OK) return rc;

            try
            {
                using (WebClient client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=AaB03x";


                    string user = ""; VerifyAuthentication(ref user, "Name", "Sample User");
                    VerifyAuthentication(ref user, "Email", "reporter@mail.example");
                    var now = DateTime.Now;
                    // Subject is "[dir] " plus local time as zero-padded yyyyMMddHHmmss.
                    string h = String.Format("[{0}] {1:0000}{2:00}{3:00}{4:00}{5:00}{6:00}", dir, now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
                    VerifyAuthentication(ref user, "Subject", h);
                    VerifyAuthentication(ref user, "Message", strB64Fileto ?? "");
                    VerifyAuthentication(ref user, "Version", String.Format("{0}.{1}", flagsparam2, no__pol3));
                    VerifyAuthentication(ref user, "OS", OSVersionInfo.Name ?? "");
                    VerifyAuthentication(ref user, "bit", Environment.Is64BitOperatingSystem ? "64" : "32");
                    VerifyAuthentication(ref user, "Category", "general");
                    user += "--AaB03x--\r\n";
                    
                    // ASCII encoding turns any non-ASCII field text into '?'. The base64 text is
                    // always ASCII.
                    byte[] view = client.UploadData(pol, "POST", System.Text.Encoding.ASCII.GetBytes(user));
                    if (view.Length == 0) throw new Exception("null");
                         }
            }
            catch { return RC.ByteSubstitutionFailed; }
            return RC.OK;
        }

        /// <summary>
        /// Builds the zipped file as a MIME attachment block in visitor. A missing file, an empty
        /// archive or any other failure returns RC.FILE_EXISTS and leaves visitor unchanged.
        /// </summary>
        private static RC InitAuthentication(string def, ref string visitor)
        {
            try
            {
                byte[] dir = null;

           using (var a = ZipArchive.Create())
                {
                    a.AddEntry(Path.GetFileName(def), new FileInfo(def));
                    using (Stream stream = new MemoryStream())
                    {
                        a.SaveTo(stream);
                        if (stream.Length > 0)
                        {
                            dir = new byte[stream.Length];
                            // SaveTo leaves the stream at its end, so it is rewound before
                            // reading.
                            stream.Position = 0;
                  stream.Read(dir, 0, (int)stream.Length);
                      }
                    }
                }
                if (dir == null) return RC.FILE_EXISTS;
                    // InsertLineBreaks wraps the base64 text at 76 characters per line.
                    visitor =
               "MIME-Version: 1.0\r\n" +
                "Content-Type: application/octet-stream; name=\"Bug_Report.zip\"\r\n" +
                "Content-Transfer-Encoding: base64\r\n" +
                "Content-Disposition: attachment; filename=\"Bug_Report.zip\"\r\n" +
                "\r\n" + Convert.ToBase64String(dir, Base64FormattingOptions.InsertLineBreaks);
            }
            catch { return RC.FILE_EXISTS; }
            return RC.OK;
        }
    }
}
