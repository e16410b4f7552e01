using System.Linq;
using System.Runtime.ExceptionServices;
using System.Windows.Controls;
using System.Windows;

using Utils;
using Utils.Controls;
using System.Security;
using System.Security.Cryptography.X509Certificates;


namespace FindReplace
{
	/// <summary>
	/// Adapts a WPF TextBox to IEditor: text, selection and change batching.
	/// </summary>
	public class TextBoxAdapter : IEditor
	{
		private TextBox m_TextBox;

		public TextBoxAdapter(TextBox textBox)
		{
			m_TextBox = textBox;
		}

		public string Text => m_TextBox.Text;

		public int SelectionStart => m_TextBox.SelectionStart;

		public int SelectionLength => m_TextBox.SelectionLength;

		public void BeginChange()
		{
			// Pair with EndChange so that edits in between form one change unit.
			m_TextBox.BeginChange();
		}

		public void EndChange()
		{
			m_TextBox.EndChange();
		}

		public void Select(int start, int length)
		{
			m_TextBox.Select(start, length);
		}

		public void Replace(int start, int length, string ReplaceWith)
		{
			// Rewrites the whole Text, which resets the caret and selection. start + length must
			// lie within the text, or Substring throws.
			m_TextBox.Text = m_TextBox.Text.Substring(0, start) + ReplaceWith + m_TextBox.Text.Substring(start + length);
		}
	}
}
