/*
 * A dialog picker control that exposes four boolean preview-pane settings, all stored in one
 * PreviewPaneOptions instance. Its title text and font weight depend on whether the preview pane
 * is shown. The settings are loaded from and saved to an IniFile section, and UpdateData exchanges
 * state between the live options and a second PreviewPaneOptions instance when the dialog is
 * initialized or canceled.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Structs;
using System.ComponentModel;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for PreviewPane-PickerControl.xaml
    /// </summary>
    public partial class TestsImporter : CustomDialogPickerBase, INotifyPropertyChanged
    {
        /// <summary>
        /// Chosen from ShowPreviewPane: the "hidden" label when it is false, otherwise the
        /// "visible" label, both passed through the T._ localization call.
        /// </summary>
        public override string Title
        {
            get
            {
                if (!ShowPreviewPane)
                    return T._("Preview pane: hidden", "");

                return T._("Preview pane: visible", "");
            }
        }

        /// <summary>
        /// Matches Title, so a shown preview pane appears in bold and a hidden one in normal
        /// weight.
        /// </summary>
        public override FontWeight TitleFontWeight
        {
            get
            {
                if (!ShowPreviewPane)
                    return FontWeights.Normal;

                return FontWeights.Bold;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local first means a subscriber removed between the null
            // check and the call cannot cause a null reference.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }


        /// <summary>
        /// This and the three properties below read and write fields of managerImporter directly,
        /// so Get and Set persist the same values.
        /// </summary>
        public bool ShowPreviewPane
        {
            get { return managerImporter.m_AdapterImporter; }
            set { managerImporter.m_AdapterImporter = value; }
        }
        
        public bool ShowPageNumber
        {
            get { return managerImporter.collectionImporter; }
            set { managerImporter.collectionImporter = value; }
        }

        public bool ShowPageSize
        {
            get { return managerImporter.m_DatabaseImporter; }
            set { managerImporter.m_DatabaseImporter = value; }
        }

        public bool ShowAttachmentList
        {
            get { return managerImporter._GlobalImporter; }
            set { managerImporter._GlobalImporter = value; }
        }

        /// <summary>
        /// managerImporter holds the live settings; messageImporter is used only in UpdateData.
        /// </summary>
        public PreviewPaneOptions managerImporter = new PreviewPaneOptions();
        public PreviewPaneOptions messageImporter = new PreviewPaneOptions();

        public TestsImporter()
        {
            this.InitializeComponent();
        }

        public override void Get(IniFile ini, string section, string entryNamePrefix)
        {
            managerImporter.Get(ini, section, entryNamePrefix);
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix)
        {
            managerImporter.Set(ini, section, entryNamePrefix);
        }

        /// <summary>
        /// Initialized passes the live options to messageImporter.FindTag; Canceled passes
        /// messageImporter back to managerImporter.FindTag. Any other ActualData value does
        /// nothing.
        /// </summary>
        public override void UpdateData(ActualData data)
        {
            switch (data)
            {
                case ActualData.Initialized:
                    messageImporter.FindTag(managerImporter);
                    break;

                case ActualData.Canceled:
                    managerImporter.FindTag(messageImporter);
                    break;
            }
        }
    }
}
