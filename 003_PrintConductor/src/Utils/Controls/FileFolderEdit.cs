/*
 * Provides a button-equipped text field that opens a folder browser when clicked. The browser
 * starts at the current text, optionally passed through a caller-supplied macro expander, and the
 * chosen folder path is written back into the text.
 */
using System.Windows.Controls;
using System;
using System.Windows;

namespace Utils.Controls
{
	public class FileFolderEdit: ButtonedEdit
	{
		public FileFolderEdit()
			: base()
		{
			this.Click += FileFolderEdit_Click;
			this.OFD_Description = "Select folder";
		}

		private void FileFolderEdit_Click(object sender, RoutedEventArgs e)
		{
			string PathSB = "";
			// If no expander is set, or it returns null, the raw text is used as the starting
			// folder.
			string full_dir_path = this.ExpandPathMacros?.Invoke(this.Text) ?? this.Text;
			if (Win32.BrowseForFolderDialog(
				new System.Windows.Interop.WindowInteropHelper(System.Windows.Application.Current.MainWindow).Handle,
				out string full_path, null, ref PathSB, null, full_dir_path, this.OFD_Description, null))
			{
				// The text changes only when the dialog call returns true.
				this.Text = full_path;
			}
		}

		public string OFD_Description { get; set; }

		public static readonly DependencyProperty ExpandPathMacrosProperty = DependencyProperty.Register(
			nameof(ExpandPathMacros), 
			typeof(Func<string, string>), 
			typeof(FileFolderEdit), 
			new UIPropertyMetadata(null));

		public Func<string, string> ExpandPathMacros
		{
			get {
				return (Func<string, string>)this.GetValue(ExpandPathMacrosProperty);
			}

			set { this.SetValue(ExpandPathMacrosProperty, value);}
		}
	}
}
