using System.Collections.Generic;
using System.Windows.Input;

namespace PrintConductor
{
    public partial class MainWindow
    {
        /// <summary>
        /// The Find dialog's state (Messages/FindDialog): the last 16 search texts, most recent
        /// first, and its two options. Kept for the session, as long as the window lives.
        /// </summary>
        internal List<string> findHistory;
        internal bool findCaseSensitive;
        internal bool findUseWildcards;

        /// <summary>
        /// The file-list save option of Common/FileList_save_settings_dialog (write paths relative
        /// to the list file). SerializeFilelist does not read it and writes full paths.
        /// </summary>
        internal bool writeRelativeFilePath;

        /// <summary>
        /// WindowCommands.Find_Command (Ctrl+F): opens the Find dialog beside the list, one at a
        /// time, when the list has entries and may be changed.
        /// </summary>
        void Find_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (CanUpdateNonEmptyList && !Messages.Tag.m_Proc)
                new Messages.Tag { Owner = this }.SetBase();
        }
    }
}
