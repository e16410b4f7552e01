/*
 * Checks a remote version file for a release newer than the client version given at construction.
 * DownloadVersionXml stores the XML text and sets the logger that NewVersionAvailable,
 * GetNewVersion, GetVersionTag and DecodeVersionXML then use. CheckVersionTxt reads a two-token
 * text file on its own instead. Versions compare as decimals, with the client version built as
 * major plus minor divided by ten.
 */
using System;
using System.Globalization;
using System.Xml.Linq;
using System.Xml.XPath;

using Utils;

namespace PrintConductor.Structs
{
	public class UpdateInfo
	{
		private readonly int client_verMajor;
		private readonly int client_verMinor;


		/// <summary>
		/// Set by DownloadVersionXml; the tag lookups log through it only once it is set.
		/// </summary>
		private Logger log;
		private string verXml;


		/// <summary>
		/// Release-notes XHTML page built by DecodeVersionXML; it stays unchanged when no XML is
		/// loaded.
		/// </summary>
		public string Schema;


		public UpdateInfo(
			int client_verMajor,
			int client_verMinor
		)
		{
			this.client_verMajor = client_verMajor;
			this.client_verMinor = client_verMinor;
		}


		public bool VersionXmlLoaded
			=> !string.IsNullOrEmpty(verXml);
		public void Clear()
		{
			verXml = null;
		}


		/// <summary>
		/// Any earlier XML is cleared first, so a failed download leaves VersionXmlLoaded false;
		/// the request times out after 10000 ms.
		/// </summary>
		public bool DownloadVersionXml(string url, string userAgent, Logger log)
		{
			Clear();
			this.log = log;


			try
			{
				WebClientEx wc = new WebClientEx {
					timeout = 10000
				};
				if (!wc.GetFile(out verXml, url, userAgent))
				{
					log.Error("Get version-XML failed: " + wc.errorMsg);
					return false;
				}
				log.Ok("Check for updates: version-XML downloaded");


				return !string.IsNullOrEmpty(verXml);
			}
			catch (Exception e) {
				log.Error(e.ToString());
			}
			return false;
		}
		public bool NewVersionAvailable()
		{
			if (!VersionXmlLoaded)
				return false;
			string versionText = GetTagValue(verXml, "/Product/Version/Number");
			if (string.IsNullOrEmpty(versionText))
				return false;


			// Commas are accepted as decimal separators. Example: client 3.4 gives 3 + 4/10 = 3.4,
			// and a server value of 3,5 parses as 3.5, so a new version is reported.
			versionText = versionText.Replace(',', '.');
			if (!decimal.TryParse(versionText, NumberStyles.Any, CultureInfo.InvariantCulture, out var versionNumber))
				return false;


			return client_verMajor + (decimal)client_verMinor / 10 < versionNumber;
		}
		public bool GetNewVersion(out string newVersionString, out decimal? newVersionNumber)
		{
			newVersionString = null;
			newVersionNumber = null;
			if (!VersionXmlLoaded)
				return false;
			string versionText = GetTagValue(verXml, "/Product/Version/Number");
			if (string.IsNullOrEmpty(versionText))
				return false;


			versionText = versionText.Replace(',', '.');
			if (!decimal.TryParse(versionText, NumberStyles.Any, CultureInfo.InvariantCulture, out var versionNumber))
				return false;


			newVersionString = versionText;
			newVersionNumber = versionNumber;
			return true;
		}


		public bool DecodeVersionXML()
		{
			if (!VersionXmlLoaded)
				return false;


			Schema = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<Body xmlns=\"http://www.w3.org/1999/xhtml\">\r\n<head>\r\n    <style type=\"text/css\">\r\n    body {\r\n        font-family: \"Segoe UI\", sans-serif;\r\n        font-size: 9pt;\r\n        color: #000;\r\n    }\r\n    </style>\r\n</head>";
			// GetRawTagValue keeps the ReleaseNotes element's own tags and inner markup, so the
			// notes are embedded as XML inside Body.
			string result = GetRawTagValue(verXml, "/Product/Version/Language/en/ReleaseNotes");
			if (string.IsNullOrEmpty(result))
			{
				log?.Error("Invalid version-XML format");
				return false;
			}
			Schema += result + "\n</Body>";
			return true;
		}
		public string GetVersionTag(string tagPath)
			=> GetTagValue(verXml, tagPath);


		/// <summary>
		/// Returns the element's concatenated text, or null when the source is empty, the path
		/// matches nothing or parsing fails.
		/// </summary>
		private string GetTagValue(string source, string tagPath)
		{
			try
			{
				if (string.IsNullOrEmpty(source))
					return null;
				XDocument doc = XDocument.Parse(source);
				return doc.XPathSelectElement(tagPath)?.Value;
			}
			catch (Exception e)
			{
				log?.Error("Get tag value failed: " + e.Message);
			}
			return null;
		}
		/// <summary>
		/// Unlike GetTagValue, it returns the element's serialized XML, tags included, rather than
		/// only its text.
		/// </summary>
		private string GetRawTagValue(string source, string tagPath)
		{
			try
			{
				if (string.IsNullOrEmpty(source))
					return null;


				XDocument doc = XDocument.Parse(source);
				XElement element = doc.XPathSelectElement(tagPath);
				return element?.ToString();
			}
			catch (Exception e)
			{
				log?.Error("Get tag raw value failed: " + e.Message);
			}
			return null;
		}


		public bool CheckVersionTxt(string url, string userAgent, Logger log, out bool newPrereleaseAvailable, out string newVersionString)
		{
			newPrereleaseAvailable = false;
			newVersionString = null;
			try
			{
				WebClientEx wc = new WebClientEx {
					timeout = 10000
				};
				if (!wc.GetFile(out string verTxt, url, userAgent))
				{
					log.Error("Get version-TXT failed: " + wc.errorMsg);
					return false;
				}
				log.Ok("Check for updates: version-TXT downloaded");


				// The text is split on any whitespace, with empty tokens dropped. The file must hold exactly
				// two tokens, the version first, and anything else is rejected.
				string[] newVerTxt = verTxt.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
				if (2 != newVerTxt.Length)
					return false;


				newVerTxt[0] = newVerTxt[0].Replace(',', '.');
				if (!decimal.TryParse(newVerTxt[0], NumberStyles.Any, CultureInfo.InvariantCulture, out var versionNumber))
					return false;


				// The pre-release flag is set only when the text version exceeds the client
				// version. Either way the method returns true with the version string.
				if (client_verMajor + (decimal)client_verMinor / 10 < versionNumber)
					newPrereleaseAvailable = true;


				newVersionString = newVerTxt[0];
				return true;
			}
			catch (Exception e)
			{
				log.Error(e.ToString());
			}
			return false;
		}
	}
}
