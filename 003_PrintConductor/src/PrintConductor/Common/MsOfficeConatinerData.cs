/*
 * Gives a label for a file filter entry. A known file type takes its name from the FilesInfo
 * description, or "?" if there is none; otherwise the label is built from the extension, so "docx"
 * gives "\".DOCX\" file".
 */
using System;
using Utils;

namespace PrintConductor.Common
{
	class MsOfficeConatinerData
	{
		internal FileType filentypeiteminFileFilter;
		internal string ExtensionAsDottedString;
		internal int attrvalueitemnum;
		
		internal string GetFileDescriptionByFileType(FilesInfo finfo)
		{
			if (this.filentypeiteminFileFilter != FileType.Unknown)
				return (finfo.GetFileDescrByType(
						this.filentypeiteminFileFilter)?.name ?? "?");
			else
				return string.Format("\".{0}\" file", this.ExtensionAsDottedString.ToUpperInvariant());
		}
	}
}
