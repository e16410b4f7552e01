using System.Windows;
using System.Windows.Controls;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
    /// <summary>
    /// Base of the panels shown in the drop-down of a picker combo box. A panel reads its
    /// settings from and writes them to an INI section (Get/Set), gives the one-line Title that the
    /// closed box shows, and keeps or restores its data as the drop-down opens and closes
    /// (UpdateData).
    /// </summary>
    public abstract class CustomDialogPickerBase : UserControl
    {
        /// <summary>
        /// The moments UpdateData is told about. On opening the combo box sends Initialized and
        /// SaveControlData (keep a copy of the data); on Cancel, Canceled and RestoreControlData
        /// (put the copy back).
        /// </summary>
        public enum ActualData
        {
            Initialized,
            Canceled,
            RestoreControlData,
            SaveControlData
        }

        /// <summary>
        /// Whatever the owner hands the panel to work with.
        /// </summary>
        public object userData;

        /// <summary>
        /// The settings object the panel edits, where it has one.
        /// </summary>
        public virtual Tp_Base TpObj => null;

        public abstract void Get(IniFile ini, string section, string entryNamePrefix);

        public abstract void Set(IniFile ini, string section, string entryNamePrefix);

        public abstract void UpdateData(ActualData data);

        /// <summary>
        /// The text shown in the closed combo box.
        /// </summary>
        public abstract string Title { get; }

        /// <summary>
        /// True while the settings are at their defaults.
        /// </summary>
        public virtual bool IsDefault => false;

        /// <summary>
        /// Bold marks settings changed from their defaults.
        /// </summary>
        public virtual FontWeight TitleFontWeight => IsDefault ? FontWeights.Normal : FontWeights.Bold;
    }
}
