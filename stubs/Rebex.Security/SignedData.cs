// Stand-in for Rebex.Security.Cryptography.Pkcs.SignedData (Rebex is a paid library that the package
// feed does not serve). Only what CaldaZa's CP7MHelper calls: load a PKCS #7 / CMS signed-data file
// (DER, or Base64 as some .p7m files are) and hand out the signed content. The work is done by
// .NET's System.Security.Cryptography.Pkcs.SignedCms.
using System;
using System.IO;

namespace Rebex.Security.Cryptography.Pkcs
{
    public class SignedData
    {
        public ContentInfo ContentInfo { get; private set; }

        public void Load(Stream input)
        {
            byte[] data;
            using (var ms = new MemoryStream())
            {
                input.CopyTo(ms);
                data = ms.ToArray();
            }
            // A DER structure starts with a SEQUENCE tag; anything else is taken as Base64 text.
            if (data.Length > 0 && data[0] != 0x30)
                data = Convert.FromBase64String(System.Text.Encoding.ASCII.GetString(data));
            var cms = new System.Security.Cryptography.Pkcs.SignedCms();
            cms.Decode(data);
            ContentInfo = new ContentInfo(cms.ContentInfo.Content);
        }
    }

    public class ContentInfo
    {
        private readonly byte[] m_Content;

        internal ContentInfo(byte[] content) { m_Content = content; }

        public byte[] ToArray() => (byte[])m_Content.Clone();
    }
}
