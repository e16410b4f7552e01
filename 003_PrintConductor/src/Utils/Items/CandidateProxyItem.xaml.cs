/*
 * User control that implements INotifyPropertyChanged and exposes print settings as properties.
 * These cover copies, collation, paper sources for the document and for cover pages, cover page
 * templates, duplex mode, scaling and zoom. It holds a MapSerializerBridge and an Info reader,
 * both created by field initializers, plus two private flags. Event handlers cover routed events,
 * ComboBox setup and a RecentFilesPopupControl status change. The static constructor calls
 * RunProperty once before first use.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.ComponentModel;
using Utils.Controls;
using PrintConductor.Readers;
using Utils.Bridges;
using System.Runtime.CompilerServices;

namespace Utils.Items
{
    /// <summary>
    /// Interaction logic for CandidateProxyItem.xaml
    /// </summary>
    public partial class CandidateProxyItem : UserControl, INotifyPropertyChanged
    {
        #region Notify Property Change
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Takes the property name, defaulting to null; under the INotifyPropertyChanged convention
        /// a null name means every property may have changed.
        /// </summary>
        protected virtual void OnPropertyChanged(string config = null)
        {
        }
        #endregion

        /// <summary>
        /// Readonly and set by its initializer, so each control instance owns one bridge for its
        /// whole life.
        /// </summary>
        readonly MapSerializerBridge m_Identifier = new MapSerializerBridge();
        readonly PrintConductor.Readers.Info m_Object = new PrintConductor.Readers.Info();

        bool prototype;
        bool m_Thread;

        static CandidateProxyItem()
        {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }

        public bool IsModified
        {
            get { return true; }
			set { }
        }

        /// <summary>
        /// Callers that pass no argument get isasset as true.
        /// </summary>
        internal void VisitHelper(bool isasset = true)
        {
        }

        public string CurrentPreset
        {
			get { return null; }
        }

        public int Copies
        {
			get { return 0; }
            set { }
        }

        /// <summary>
        /// Read-only, unlike Copies, which also has a setter.
        /// </summary>
        public int CopiesFromDevmode
        {
			get { return 0; }
        }

        public bool CopiesAsInPrinter
        {
            get { return true; }
			set { }
        }

		/// <summary>
		/// Its getter's default(CollationMode) is the enum's zero value.
		/// </summary>
		public CollationMode Collate
        {
            get { return default(CollationMode); }
            set { }
        }

        public int PaperSourceForDocument
        {
			get {  return 0; }
			set {   }
        }

        public bool PrintCoverPage
        {
			get { return true; }
			set { }
        }

        public string CoverPageTemplate
        {
			get  {  return null; }
			set { }
        }

        public int PaperSourceForCoversPage
        {
			get { return 0; }
			set { }
        }
        
        public bool PrintFolderCoverPage
        {
			get { return true; }
			set { }
        }

        public string FolderCoverPageTemplate
        {
			get { return null;   }
			set { }
        }

        public int PaperSourceForFolderCover
        {
			get { return 0; }
			set { }
        }
        
        public int DuplexMode
        {
			get { return 0; }
			set { }
        }

        /// <summary>
        /// The property has the same name as its type; C# resolves ScaleMode to the type or the
        /// member by context.
        /// </summary>
        public ScaleMode ScaleMode
        {
            get { return default(ScaleMode); }
            set { }
        }

        public int ZoomPercent
        {
            get { return 0; }
            set { }
        }

		public CandidateProxyItem()
		{
		}

		/// <summary>
		/// Async void routed-event handler; exceptions escape to the dispatcher rather than to any
		/// caller.
		/// </summary>
		private async void PrintHelper(object spec, RoutedEventArgs visitor)
        {
        }

		/// <summary>
		/// Public async void, so callers cannot await it or observe when it finishes.
		/// </summary>
		public async void CountHelper()
		{
		}

		private void FindHelper(ComboBox comboBox, CollationMode visitor)
        {
        }

		private void InvokeHelper(ComboBox comboBox, string token)
		{
		}

		/// <summary>
		/// Takes the popup and its new status and returns a boolean to the caller.
		/// </summary>
		private bool MRUDControlStatusChanged(RecentFilesPopupControl popup, RecentFilesPopupControl.Status status)
        {
            return true;
        }

		private void DisableHelper(object sender, RoutedEventArgs reg)
        {
        }

		private void TestHelper(string info)
        {
        }

		private void ChangeHelper(object item, RoutedEventArgs cfg)
        {
        }
    }
}
