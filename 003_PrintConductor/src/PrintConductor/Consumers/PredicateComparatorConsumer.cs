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
		private TextBox m_PropertyModel;

		public TextBoxAdapter(TextBox config)
		{
			m_PropertyModel = config;
		}

		public string Text => m_PropertyModel.Text;

		public int SelectionStart => m_PropertyModel.SelectionStart;

		public int SelectionLength => m_PropertyModel.SelectionLength;

		public void BeginChange()
		{
			// Pair with EndChange so that edits in between form one change unit.
			m_PropertyModel.BeginChange();
		}

		public void EndChange()
		{
			m_PropertyModel.EndChange();
		}

		public void Select(int var1, int cont_High)
		{
			m_PropertyModel.Select(var1, cont_High);
		}

		public void Replace(int start, int length, string ReplaceWith)
		{
			// Rewrites the whole Text, which resets the caret and selection. start + length must
			// lie within the text, or Substring throws.
			m_PropertyModel.Text = m_PropertyModel.Text.Substring(0, start) + ReplaceWith + m_PropertyModel.Text.Substring(start + length);
		}
	}
}
