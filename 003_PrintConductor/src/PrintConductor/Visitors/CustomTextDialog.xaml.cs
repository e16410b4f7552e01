/*
 * Dialog that edits only a column's header: the constructor copies @base into Header, and OK
 * writes it back, sets DialogResult to true and closes. Closing any other way leaves the column
 * unchanged.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor.Visitors
{
    /// <summary>
    /// Interaction logic for CustomTextDialog.xaml
    /// </summary>

    public partial class DicModelVisitor : Window
    {
        private PrintConductor.Common.FileListColumn info;

        private String header;
        public String Header
        {
            get { return header; }
            set { header = value; }
        }

        public DicModelVisitor(PrintConductor.Common.FileListColumn first)
        {
            info = first;
            this.Header = first.@base;
            (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
            this.InitializeComponent();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            info.@base = Header;
            this.DialogResult = true;
            this.Close();
        }
    }
}
