/*
 * Encode turns bytes into text: a 10-byte header with the input length and a Func.CRCUpdate
 * checksum, then the Func.DeflateStream output, all Base64-encoded with line breaks. Decode
 * reverses these steps and succeeds only if the signature, inflated length and checksum all match.
 * WebClientEx adds TLS 1.2, a timeout and a per-call user agent to WebClient, and reports download
 * failures through a bool and errorMsg.
 */
using System;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Utils
{
    public static class FlatedBase64
    {
        /// <summary>
        /// Pack=1 removes padding, so Marshal.SizeOf in Decode yields 10 (1+1+4+4) and the fields
        /// sit at fixed offsets 0, 1, 2 and 6.
        /// </summary>
        [StructLayoutAttribute(LayoutKind.Sequential, Pack=1)]
        private struct Header
        {
            public byte Signature1;
            public byte Signature2;
            public uint Length;
            public uint Crc;

            [MethodImpl(MethodImplOptions.NoInlining)]
            public Header(uint length, uint crc)
            {
                Signature1 = 119;
                Signature2 = 136;
                Length = length;
                Crc = crc;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool Encode(byte[] from, out string to)
        {
            to = "";
            // Empty input returns false with an empty string, so a zero-length array cannot be
            // round-tripped.
            if (from.Length == 0)
                return false;

            var outStream = new MemoryStream();
            var header = new Header((uint)from.Length, Func.CRCUpdate(0, from));
            StreamExtensions.WriteStruct(outStream, header);

            if (!Func.DeflateStream(from, outStream, true))
                return false;

            outStream.Position = 0;
            to = Convert.ToBase64String(outStream.ToArray(), Base64FormattingOptions.InsertLineBreaks);
            return to != "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool Decode(string from, MemoryStream to)
        {
            byte[] _base64CompressedBytes = Convert.FromBase64String(from);
            int startIndex = Marshal.SizeOf(typeof(Header));
            // Because the header is 10 bytes, fewer than 13 decoded bytes are rejected as too
            // short to hold a header plus compressed data.
            if (_base64CompressedBytes.Length < startIndex + 3)
                return false;

            // Pinning fixes the array's address while PtrToStructure copies its first 10 bytes
            // into a Header.
            GCHandle pinned = GCHandle.Alloc(_base64CompressedBytes, GCHandleType.Pinned);
            var header = (Header)Marshal.PtrToStructure(pinned.AddrOfPinnedObject(), typeof(Header));
            pinned.Free();

            if (header.Signature1 != 119 || header.Signature2 != 136)
                return false;

            //set the current buffer to the content of the new stream
            var inStream = new MemoryStream(_base64CompressedBytes, startIndex, _base64CompressedBytes.Length - startIndex, false);

            // The length and CRC checks below use the whole of to, so the stream must be empty on
            // entry or they fail.
            if (!Func.InflateStream(inStream, to, true))
                return false;

            //compare string length and Crc32
            if (((long)header.Length != to.Length) || (header.Crc != Func.CRCUpdate(0, to.ToArray())))
                return false;

            return true;
        }
    }

    public class WebClientEx : WebClient
    {
        private string _userAgent;
        public string errorMsg;
        public int timeout;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public WebClientEx()
        {
            timeout = 5000;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override WebRequest GetWebRequest(Uri address)
        {
            // ServicePointManager is process-wide, so each request sets TLS 1.2 for every
            // connection the process opens.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            HttpWebRequest webRequest = (HttpWebRequest)base.GetWebRequest(address);
            webRequest.Timeout = timeout;
            webRequest.UserAgent = this._userAgent;
            webRequest.AllowAutoRedirect = true;

            return webRequest;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool GetFile(out string to, string url, string userAgent)
        {
            // This must be set before the download, because GetWebRequest reads _userAgent while
            // DownloadString builds the request.
            _userAgent = userAgent;
            try
            {
                to = DownloadString(url);
            }
            catch (Exception e)
            {
                to = "";
                errorMsg = e.Message;
                return false;
            }
            return to != "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool SaveFileToFolder(string outFolder, string url, string userAgent)
        {
            _userAgent = userAgent;
            try
            {
                string fromFile = Path.Combine(outFolder, Path.GetFileName(url));
                DownloadFile(url, fromFile);
            }
            catch (Exception e)
            {
                errorMsg = e.Message;
                return false;
            }
            return true;
        }
    }
}
