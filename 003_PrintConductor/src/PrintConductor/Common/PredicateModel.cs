/*
 * Downloads a product version XML document and answers questions about it: whether a newer version
 * exists, what that version is, what one element holds, and a release notes block wrapped in
 * header markup. VerifySingleton must succeed first, because it fills the shared downloaded text
 * and sets the logger. Until then every query returns false or null, and its errors are not logged
 * because the logger is still null. Each query parses the stored text again, so a malformed
 * document makes every query fail.
 */
using System;
using System.Globalization;
using System.Xml.Linq;
using System.Xml.XPath;
using Utils;

namespace PrintConductor.Common
{
	public class PredicateModel
	{
		/// <summary>
		/// Installed major version. With _TokenModel as tenths, it forms the number compared
		/// against the remote version.
		/// </summary>
		private readonly int _RegModel;

		private readonly int _TokenModel;

		private XmlLogger contextModel;

		private string stateModel;

		/// <summary>
		/// Output of CalculateSingleton: the header markup, then the raw release notes element,
		/// then the closing tag.
		/// </summary>
		public string _RoleModel;

		public PredicateModel(int lengthparam, int result_amount)
		{
			_RegModel = lengthparam;
			_TokenModel = result_amount;
		}

		[System.Runtime.CompilerServices.SpecialName]
		public bool PatchSingleton()
		{
			return !stateModel.IsNullOrEmpty();
		}

		public void ChangeSingleton()
		{
			stateModel = null;
		}

		public bool VerifySingleton(string item, string attr, XmlLogger dir)
		{
			// Clears the previous download first, so a failed fetch leaves PatchSingleton false
			// instead of answering from old text.
			ChangeSingleton();
			contextModel = dir;
			try
			{
				WebClientEx client = new WebClientEx
				{
					timeout = 10000
				};
				if (!client.GetFile(out stateModel, item, attr))
				{
					dir.ErrorWithDetails("Get version-XML failed", client.errorMsg);
					return false;
				}
				dir.Ok("Check for updates: version-XML downloaded");
				// A download that succeeds but returns an empty body still counts as failure.
				return !stateModel.IsNullOrEmpty();
			}
			catch (Exception e)
			{
				dir.Error(e.ToString());
			}

			return false;
		}

		public bool UpdateSingleton()
		{
			if (!PatchSingleton())
			{
				return false;
			}

			string requestResult = PostSingleton(stateModel, "/Product/Version/Number");
			if (requestResult.IsNullOrEmpty())
			{
				return false;
			}
			// Commas become dots before parsing, because NumberStyles.Any with the invariant
			// culture reads a comma as a thousands separator: "3,5" would parse as 35 instead of
			// 3.5.
			requestResult = requestResult.Replace(',', '.');
			if (!decimal.TryParse(requestResult, NumberStyles.Any, CultureInfo.InvariantCulture, out var dRequestResult))
			{
				return false;
			}
			// The installed version is major plus minor tenths. Major 3 and minor 2 give 3.2, so a
			// remote "3.5" returns true and "3.2" returns false.
			return (decimal)_RegModel + (decimal)_TokenModel / 10m < dRequestResult;
		}

		public bool InitSingleton(out string last, out decimal? col)
		{
			last = null;
			col = null;
			if (!PatchSingleton())
			{
				return false;
			}
			string requestResult = PostSingleton(stateModel, "/Product/Version/Number");
			if (requestResult.IsNullOrEmpty())
			{
				return false;
			}
			requestResult = requestResult.Replace(',', '.');
			if (!decimal.TryParse(requestResult, NumberStyles.Any, CultureInfo.InvariantCulture, out var dRequestResult))
			{
				return false;
			}
			// The out values are set only after the number parses, so callers get both or neither.
			last = requestResult;
			col = dRequestResult;
			return true;
		}

		public bool CalculateSingleton()
		{
			if (!PatchSingleton())
			{
				return false;
			}
			// The header is assigned before the lookup, so on failure the field holds only the
			// header.
			_RoleModel = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<Body xmlns=\"http://www.w3.org/1999/xhtml\">\r\n<head>\r\n    <style type=\"text/css\">\r\n    body {\r\n        font-family: \"Segoe UI\", sans-serif;\r\n        font-size: 9pt;\r\n        color: #000;\r\n    }\r\n    </style>\r\n</head>";
			// SortSingleton returns the element's full markup, including its own tag, not just its
			// text.
			string str3 = SortSingleton(stateModel, "/Product/Version/Language/en/ReleaseNotes");
			if (str3.IsNullOrEmpty())
			{
				contextModel?.Error("Invalid version-XML format");
				return false;
			}
			_RoleModel = _RoleModel + str3 + "\n</Body>";
			return true;
		}

		public string CancelSingleton(string item)
		{
			return PostSingleton(stateModel, item);
		}

		private string PostSingleton(string xmlText, string tagPath)
		{
			try
			{
				if (xmlText.IsNullOrEmpty())
				{
					return null;
				}
				XDocument doc = XDocument.Parse(xmlText);
				// Returns the joined text of the first element matching the path, or null when
				// nothing matches.
				return doc.XPathSelectElement(tagPath)?.Value;
			}
			catch (Exception e)
			{
				contextModel?.Error("Get tag value failed: " + e.Message);
			}
			return null;
		}

		private string SortSingleton(string ident, string tagPath)
		{
			try
			{
				if (ident.IsNullOrEmpty())
				{
					return null;
				}
				XDocument doc = XDocument.Parse(ident);
				XElement element = doc.XPathSelectElement(tagPath);
				return element?.ToString();
			}
			catch (Exception e)
			{
				contextModel?.Error("Get tag raw value failed: " + e.Message);
			}
			return null;
		}
	}
}
