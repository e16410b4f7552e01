/*
 * Writes HTML-styled log text to a file, appending to existing content and writing a UTF-8 byte
 * order mark only into an empty file. Every output path goes through RawPrint, which writes and
 * flushes at once, swallows write errors, and does nothing while no file is open. TextAttrib holds
 * colours and flags. StartTag and EndTag wrap text in span elements, using a class name when the
 * attribute's id is a key in sdict and an inline style otherwise. PrintHeader builds a style block
 * from sdict, so entries should be added to sdict before it is called.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;


namespace Utils
{
	public class BaseLogger
	{
		public class TextAttrib
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			public TextAttrib(string id, UInt32 textColor = 0x000000, UInt32 backColor = 0xFFFFFF, bool useTab = true, bool bold = false, bool italic = false, bool underline = false)
			{
				this.id = id;
				this.textColor = textColor;
				this.backColor = backColor;
				this.useTab = useTab;
				this.bold = bold;
				this.italic = italic;
				this.underline = underline;
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public TextAttrib(TextAttrib rhs)
			{
				assign(rhs);
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			private void assign(TextAttrib a)
			{
				this.id = a.id;
				this.textColor = a.textColor;
				this.backColor = a.backColor;
				this.bold = a.bold;
				this.italic = a.italic;
				this.underline = a.underline;
				this.useTab = a.useTab;
			}

			public string id;
			public UInt32 textColor;
			public UInt32 backColor;
			public bool bold;
			public bool italic;
			public bool underline;
			public bool useTab;
		}

		private const UInt32 DEF_COLOR_BG = 0xFFFFFF;
		private const UInt32 DEF_COLOR_TEXT = 0x000000;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public BaseLogger()
		{
			// normalAttrib is the fallback for a null argument in StartTag and EndTag; its default
			// colours mean neither method writes a tag.
			normalAttrib = new TextAttrib("color-normal");
			noTabAttrib = new TextAttrib("color-nothide");
			sdict = new Dictionary<string, TextAttrib>();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		~BaseLogger()
		{
			Close();
		}

		public string Path
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return file_path;
            }
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool IsOpened()
		{
			return file != null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual bool Open(string path)
		{
			try
			{
				file = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);

				// A new or empty file gets the BOM bytes first; a non-empty file is positioned at
				// its end, so earlier content is kept.
				if (file.Length == 0)
				{
					file.WriteByte(0xEF);
					file.WriteByte(0xBB);
					file.WriteByte(0xBF);
				}
				else
				{
					file.Seek(0, SeekOrigin.End);
				}

				file_path = path;
			}
			catch
			{
				return false;
			}

			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void Close()
		{
			if (IsOpened())
			{
				try
				{
					file.Close();
				}
				catch
				{ }

				// file is cleared even if Close threw, so IsOpened reports false afterwards.
				file = null;
			}

			file_path = "";
			_curTabIndex = 0;
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SetFontSizeStartTag(double factor)
		{
			RawPrint(String.Format("<font size='{0}'>", factor));
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SetFontSizeEndTag()
		{
			RawPrint("</font>");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SetFontWeightStartTag(string weight="normal")
		{
			RawPrint("<font style='font-weight:" + weight + "'>");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void SetFontWeightEndTag()
		{
			RawPrint("</font>");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void PrintHeader()
		{
			if (!IsOpened())
			{
				return;
			}

			if (sdict.IsEmpty())
			{
				RawPrint("<style type='text/css'>.color-normal { }</style>");
			}
			else
			{
				RawPrint("<style type='text/css'>");
				foreach (var e in sdict)
				{
					// X6 pads each colour to six hex digits, so a backColor of 0xFFFF00 becomes
					// '#FFFF00' and a textColor of 0 becomes '#000000'.
					string r = String.Format(".{0} {{ background-color: #{1:X6}; color: #{2:X6}; ", e.Key, e.Value.backColor, e.Value.textColor);
					if (e.Value.bold)
					{
						r += "font-weight: bold;";
					}

					if (e.Value.italic)
					{
						r += "font-style: italic;";
					}

					if (e.Value.underline)
					{
						r += "text-decoration: underline;";
					}

					r += " }";

					RawPrint(r);
				}

				RawPrint("</style>");
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void PrintFooter()
		{
			if (!IsOpened())
			{
				return;
			}

			RawPrint("<URI></URI>");
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Print(TextAttrib tattr, string str)
		{
			if (!IsOpened())
			{
				return;
			}

			if (tattr == null)
			{
				RawPrint(str);
			}
			else
			{
				StartTag(tattr);
				RawPrint(str);
				EndTag(tattr);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void StartTag(TextAttrib p_tattr)
        {
			if (p_tattr == null)
			{
				p_tattr = normalAttrib;
			}

			// An attribute with default colours writes neither indentation nor a span; EndTag
			// tests the same condition so that opening and closing tags stay paired.
			if (p_tattr.backColor == DEF_COLOR_BG && p_tattr.textColor == DEF_COLOR_TEXT)
			{
				return;
			}

			print_tab_if_needed(p_tattr);

			if (sdict.ContainsKey(p_tattr.id))
			{
				RawPrint(string.Format("<span class='{0}'>", p_tattr.id));
			}
			else
			{
				// The inline style carries only the non-default colours; bold, italic and
				// underline reach the output only through a class declared in PrintHeader.
				RawPrint(String.Format("<span style='{0}{1}'>",
					p_tattr.backColor == DEF_COLOR_BG ? "" : String.Format("background-color: #{0:X6};", p_tattr.backColor),
					p_tattr.textColor == DEF_COLOR_TEXT ? "" : String.Format("color: #{0:X6};", p_tattr.textColor)));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void EndTag(TextAttrib p_tattr)
        {
			if (p_tattr == null)
			{
				p_tattr = normalAttrib;
			}

			if (p_tattr.backColor != DEF_COLOR_BG || p_tattr.textColor != DEF_COLOR_TEXT)
			{
				RawPrint("</span>");
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void print_tab_if_needed(TextAttrib a)
		{
			if (a.useTab)
			{
				// Each tab level adds four non-breaking spaces before the span.
				for (int i = 0; i < _curTabIndex; ++i)
				{
					RawPrint("&nbsp;&nbsp;&nbsp;&nbsp;");
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected void RawPrint(string text)
		{
			if (!IsOpened())
			{
				return;
			}

			try
			{
				// Text is encoded as UTF-8 to match the BOM written by Open.
				var bytes = Encoding.UTF8.GetBytes(text);
				RawPrint(bytes);
			}
			catch
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void RawPrint(byte[] rawtext)
		{
			if (!IsOpened())
			{
				return;
			}

			try
			{
				file.Write(rawtext, 0, rawtext.Length);
				// Flushing after every write puts each piece on disk even if the logger is never
				// closed.
				file.Flush();
			}
			catch
			{
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool AppendFrom(string filepath)
		{
			if (IsOpened())
			{
				try
				{
					// The source file's bytes are copied unchanged, including any BOM it contains.
					RawPrint(File.ReadAllBytes(filepath));
					return true;
				}
				catch
				{
				}
			}

			return false;
		}

		private readonly TextAttrib normalAttrib;
		private TextAttrib noTabAttrib;
		protected FileStream file = null;
		/// <summary>
		/// Tab depth, reset to zero by Close.
		/// </summary>
		private int _curTabIndex = 0;
		private string file_path;
		public Dictionary<string, TextAttrib> sdict;
	};
}
