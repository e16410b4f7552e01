/*
 * Sends a log file as a bug report. The file is zipped in memory and wrapped as a base64 MIME
 * attachment, then posted as a multipart form. The form carries fixed sender fields, a timestamped
 * subject, the version, OS name and bitness. PostToHTTP calls ZipAsAttachment first and returns
 * its code unchanged if zipping fails.
 */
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
        /// <summary>
        /// Appends one multipart part and wraps the field name as frmparam[name]; values are
        /// inserted unescaped, and the boundary AaB03x must match the one in the Content-Type
        /// header.
        /// </summary>
        private static void AddFormField(ref string form, string name, string value)
        {

            form += "--AaB03x\r\nContent-Disposition: form-data; name=\"frmparam[" + name + "]\"" + "\r\n\r\n" + value + "\r\n";
        }

        public static ERetcode PostToHTTP(string logPath, string url, string subjectTag, int verMajor,  int verMinor)
        {
            string attachment = "";
             
            ERetcode rc = ZipAsAttachment(logPath, out attachment);

            if (rc != ERetcode.rc_Ok) return rc;

            try
            {
                using (WebClient http = new WebClient())
                {
                    http.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=AaB03x";
                    string data = "";
                    AddFormField(ref data, "Name", "Jonh Due");
                    AddFormField(ref data, "Email", "reporter@mail.example");
                    DateTime now = DateTime.Now;
                    // The subject is the tag in brackets followed by the local time as fourteen
                    // digits (year, month, day, hour, minute, second) with no separators.
                    var subject = $"[{subjectTag}] {now.Year:0000}{now.Month:00}{now.Day:00}{now.Hour:00}{now.Minute:00}{now.Second:00}";
                    AddFormField(ref data, "Subject", subject);
                    // The whole MIME attachment text, including the base64 zip, travels as the
                    // plain value of the Message field.
                    AddFormField(ref data, "Message", attachment == null ? "" : attachment);
                    AddFormField(ref data, "Version", string.Format("{0}.{1}", verMajor, verMinor));
                    AddFormField(ref data, "OS", Utils.OSVersionInfo.Name == null ? "" : Utils.OSVersionInfo.Name);
                    AddFormField(ref data, "bit", Environment.Is64BitOperatingSystem ? "64" : "32");
                    AddFormField(ref data, "Category", "general");
                    // The closing boundary, with trailing dashes, ends the multipart body, so it
                    // must come after every field.
                    data += "--AaB03x--\r\n";
                    // The body is encoded as ASCII, so any non-ASCII character in a field value,
                    // such as in the OS name, is sent as '?'.
                    byte[] response = http.UploadData(url, "POST", Encoding.ASCII.GetBytes(data));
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
        /// Zips the file at filePath in memory and returns it in attachment as a base64 MIME
        /// attachment. Every failure returns rc_UndefinedError with attachment set to "".
        /// </summary>
        static ERetcode ZipAsAttachment(string filePath, out string attachment)
        {
            try
            {
                byte[] zip_buf = null;
                using (var archive = ZipArchive.Create())
                {
                    // The archive holds a single entry named with the file name only, without its
                    // directory.
                    archive.AddEntry(Path.GetFileName(filePath), new FileInfo(filePath));
                    using (Stream stream = new MemoryStream())
                    {
                        archive.SaveTo(stream);
                        // If the save writes nothing, zip_buf stays null and the method reports
                        // failure below.
                        if (stream.Length > 0)
                        {
                            zip_buf = new byte[stream.Length];
                            // The position is rewound because SaveTo leaves the stream at its end.
                            stream.Position = 0;
                            stream.Read(zip_buf, 0, (int)stream.Length);
                        }
                    }
                }

                if (zip_buf == null)
                {
                    attachment = "";
                    return ERetcode.rc_UndefinedError;
                }

                // InsertLineBreaks splits the base64 text into 76-character lines, and the
                // attachment is always named Bug_Report.zip whatever the source file is called.
                attachment = "MIME-Version: 1.0\r\nContent-Type: application/octet-stream; " +
                      "name=\"Bug_Report.zip\"\r\nContent-Transfer-Encoding: base64\r\nContent-Disposition: attachment; " +
                      "filename=\"Bug_Report.zip\"\r\n\r\n" +
                      Convert.ToBase64String(zip_buf, Base64FormattingOptions.InsertLineBreaks);
            }
            catch
            {
                attachment = "";
                return ERetcode.rc_UndefinedError;
            }

            return ERetcode.rc_Ok;
        }
    }
}
