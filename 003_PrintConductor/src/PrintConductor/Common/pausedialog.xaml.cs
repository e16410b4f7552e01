/*
 * Shows a summary for a paused job, built from two lists the caller assigns before the window
 * loads. m_Prns gives the printed count and collection holds the failed items. On load the failed
 * list is filtered and the message text is chosen. Resume closes the window with a true dialog
 * result, and the report button passes both lists to a Publisher window.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Visitors;
using PrintConductor.Messages;
using TaskProcessor.Communicator;
using Utils;
using Utils.Localization;
using System.Collections.Generic;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for PauseDialog.xaml
    /// </summary>
    public partial class PauseDialog : Window
    {
        private TaskMessage _mainWindow;
        internal List<StatisticPrnItem> m_Prns;
        internal List<StatisticPrnItem> collection;

        public PauseDialog()
        {
            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.WindowFormCloseOnly);

            InitializeComponent();
            _mainWindow = Application.Current.MainWindow as TaskMessage;
        }

        private void window_Loaded(object sender, RoutedEventArgs e)
        {
            // Items whose rc is REMOVED_SUCCESSFULLY are dropped and the field is replaced, so the
            // report button later passes the filtered list. With 5 printed items and 3 collected
            // items, one of them removed, the text reads 5 printed and 2 failed.
            if (!collection.IsNullOrEmpty()) collection = collection.Where(x => x.rc != Utils.RC.REMOVED_SUCCESSFULLY).ToList();
            if (!collection.IsNullOrEmpty())
            {
                Text1_txt.Text = string.Format(T._("Job is paused.\n{0} documents printed successfully.\n{1} documents failed to print."), m_Prns.Count, collection.Count);
            }
            else
            {
                Text1_txt.Text = string.Format(T._("Job is paused.\n{0} documents printed successfully."), m_Prns.Count);
            }
        }

        private void Resume_btn_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void viewReport_btn_Click(object sender, RoutedEventArgs e)
        {
            new Dictionaries.Publisher
            {
                Owner = this,
                mock = this.m_Prns,
                _Queue = this.collection
            }.DestroyWatcher();
        }
    }
}
