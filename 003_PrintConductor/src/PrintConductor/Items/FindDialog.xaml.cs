using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using PrintConductor.Common;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using T = Utils.Localization.T;

namespace PrintConductor.Items
{
    public partial class FindDialog : Window
    {
        private readonly Advisor Instance = Application.Current.MainWindow as Advisor;
        /// <summary>
        /// Index in the file list where the next Find next begins; moves past each hit and returns
        /// to 0 after a miss.
        /// </summary>
        int m_SearchStart;
        public FindDialog()
        {
            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.FixedDialog);
            InitializeComponent();

            m_SearchStart = 0;

            if (!Instance.m_Iterator._InvocationStrategy._CollectionStrategy.IsNullOrEmpty())
            {
                foreach (var x in Instance.m_Iterator._InvocationStrategy._CollectionStrategy)
                    Template_cbx.Items.Add(x);
            }
        }
        /// <summary>
        /// Static, so one instance across all dialogs; ShowFindDialog ignores further calls until
        /// Window_Closed resets it.
        /// </summary>
        internal static bool IsOpen;
        public void ShowFindDialog()
        {
            if (IsOpen)
                return;
            IsOpen = true;

            // Pins the dialog near the owner's top-right corner; Owner must be set before this
            // call.
            Left = Owner.Left + Owner.Width - Width - 8;
            Top = Owner.Top + 42;

            // Modeless Show, so the file list can still be used while searching.
            Show();
            Template_cbx.Focus();
        }
        private void Window_Closed(object sender, EventArgs e)
        {
            IsOpen = false;
            // DialogResult is never set here, so focus always goes back to the main window on
            // close.
            if (!DialogResult.HasValue)
                Application.Current.MainWindow.Focus();
        }

        public bool CaseSensitive
        {
            get { return Instance.m_Iterator._InvocationStrategy.composerStrategy; }
            set { Instance.m_Iterator._InvocationStrategy.composerStrategy = value; }
        }
        public bool UseWildcards
        {
            get { return Instance.m_Iterator._InvocationStrategy._AdapterStrategy; }
            set { Instance.m_Iterator._InvocationStrategy._AdapterStrategy = value; }
        }
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void FindNext_Click(object sender, RoutedEventArgs e)
        {
            var name = Template_cbx.Text;
            if (name.IsNullOrEmpty())
                return;

            // History is kept most recent first: duplicates are removed, the term is put at the
            // front, and the list is cut to 16 entries. The combo box items are then trimmed the
            // same way.
            if (Instance.m_Iterator._InvocationStrategy._CollectionStrategy == null)
                Instance.m_Iterator._InvocationStrategy._CollectionStrategy = new List<string>();
            while (Instance.m_Iterator._InvocationStrategy._CollectionStrategy.Contains(name))
                Instance.m_Iterator._InvocationStrategy._CollectionStrategy.Remove(name);
            Instance.m_Iterator._InvocationStrategy._CollectionStrategy.Insert(0, name);
            if (Instance.m_Iterator._InvocationStrategy._CollectionStrategy.Count > 16)
                Instance.m_Iterator._InvocationStrategy._CollectionStrategy.RemoveRange(16, Instance.m_Iterator._InvocationStrategy._CollectionStrategy.Count - 16);

            while (Template_cbx.Items.Contains(name))
                Template_cbx.Items.Remove(name);
            Template_cbx.Items.Insert(0, name);
            while (Template_cbx.Items.Count > 16)
                Template_cbx.Items.RemoveAt(Template_cbx.Items.Count - 1);

            // Put back because changing the Items collection can clear the editable text.
            Template_cbx.Text = name;

            Instance.FileList_view.SelectedItems.Clear();

            bool ok = false;
            // Wraps to the top when rows were removed since the last hit.
            if (m_SearchStart >= Instance.FileList_view.Items.Count)
                m_SearchStart = 0;

            var i = 0;
            VisitorWrapper fi = null;
            for (i = m_SearchStart; i < Instance.FileList_view.Items.Count; i++)
            {
                fi = Instance.FileList_view.Items[i] as VisitorWrapper;
                if (fi == null)
                    continue;

                if (UseWildcards)
                {
                    var wildcard = name;
                    // The pattern is wrapped in stars, so it matches anywhere in the name: "rep"
                    // becomes "*rep*".
                    if (!wildcard.StartsWith('*')) wildcard = "*" + wildcard;
                    if (!wildcard.EndsWith('*')) wildcard += "*";
                    ok = fi.Name.IsMatchFilenameWithWildCards(wildcard, CaseSensitive);
                }
                else
                    ok = name.Equals(fi.Name, CaseSensitive ? StringComparison.CurrentCulture : StringComparison.CurrentCultureIgnoreCase);

                if (ok)
                    break;
            }
            if (ok)
            {
                Instance.FileList_view.ScrollIntoView(fi);
                Instance.FileList_view.SelectedItem = fi;
                Instance.FileList_view.Focus();
                // The next search starts after this hit, so repeated clicks step through every
                // match.
                m_SearchStart = i + 1;
            }
            else
            {
                RichMsgBox.Show(string.Format(T._("\"{0}\" not found", ""), name), T._("Warning", ""),
                    RichMsgBox.ButtonKind.OK,
                    System.Windows.MessageBoxImage.Exclamation);
                // After a miss the search wraps to the top; rows above the start point are
                // searched only on the next click.
                m_SearchStart = 0;
            }
        }

        private void Template_cbx_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                FindNext_Click(sender, e);
                e.Handled = true;
            }
        }
        private void AdvancedOptions_Expanded(object sender, RoutedEventArgs e)
        {
            // The window has a fixed height, so it grows and shrinks by hand to fit the expander's
            // content.
            Height += 48;
        }
        private void AdvancedOptions_Collapsed(object sender, RoutedEventArgs e)
        {
            Height -= 48;
        }
    }
}
