/*
 * Dialog page that exposes the preview-pane switches as bindable properties and lets them be
 * loaded, saved and rolled back. Each property reads and writes a field of m_ExporterModel
 * directly. Get and Set pass the IniFile through to that same instance. UpdateData copies between
 * m_ExporterModel and parserModel, so an edit can be saved as a snapshot and restored later. Title
 * and TitleFontWeight are worked out from ShowPreviewPane each time they are read.
 */
using System.ComponentModel;
using Utils;
using Utils.Controls;
using Utils.Localization;
using System.Windows.Controls;
using PrintConductor.Dictionaries;

namespace PrintConductor.Messages
{
	public partial class QueueModel : CustomDialogPickerBase, INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// The handler is copied to a local first, so an unsubscribe between the null check and the
		/// call cannot leave a null delegate to invoke.
		/// </summary>
		protected virtual void OnPropertyChanged(string config)
		{
			PropertyChangedEventHandler propertyChanged = PropertyChanged;
			if (propertyChanged != null) {
				propertyChanged(this, new PropertyChangedEventArgs(config));
			}
		}

		#region Data Members

		public bool ShowPreviewPane
		{
			get {
				return m_ExporterModel._CustomerModel;
			}
			set {
				m_ExporterModel._CustomerModel = value;
			}
		}

		public bool ShowPageNumber
		{
			get {
				return m_ExporterModel._PublisherModel;
			}
			set {
				m_ExporterModel._PublisherModel = value;
			}
		}

		public bool ShowPageSize
		{
			get {
				return m_ExporterModel.m_ParamsModel;
			}
			set {
				m_ExporterModel.m_ParamsModel = value;
			}
		}

		public bool ShowAttachmentList
		{
			get
			{
				return m_ExporterModel.m_MockModel;
			}
			set
			{
				m_ExporterModel.m_MockModel = value;
			}
		}

		/// <summary>
		/// Live values that the four properties and the file operations act on.
		/// </summary>
		public ParamsContainerDic m_ExporterModel = new ParamsContainerDic();

		/// <summary>
		/// Snapshot filled on SaveControlData and copied back on RestoreControlData. Until the
		/// first save it holds a fresh instance, with all four bools false.
		/// </summary>
		public ParamsContainerDic parserModel = new ParamsContainerDic();

		#endregion

		public QueueModel()
		{
			InitializeComponent();
		}

		public override void Get(IniFile value, string result, string c)
		{
			m_ExporterModel.Get(value, result, c);
		}

		public override void Set(IniFile item, string map, string comp)
		{
			m_ExporterModel.Set(item, map, comp);
		}

		/// <summary>
		/// Any other ActualData value leaves both instances unchanged.
		/// </summary>
		public override void UpdateData(ActualData instance)
		{
			switch (instance) {
				case ActualData.SaveControlData:
					parserModel.InvokeSingleton(m_ExporterModel);
					break;

				case ActualData.RestoreControlData:
					m_ExporterModel.InvokeSingleton(parserModel);
					break;
			}
		}

		/// <summary>
		/// Computed on every read, so it always follows ShowPreviewPane without keeping separate
		/// state.
		/// </summary>
		public override string Title
		{
			get
			{
				if (!ShowPreviewPane) {
					return T._("Preview pane: hidden");
				}
				return T._("Preview pane: visible");
			}
		}

		public override System.Windows.FontWeight TitleFontWeight
		{
			get
			{
				if (!ShowPreviewPane) {
					return System.Windows.FontWeights.Normal;
				}
				return System.Windows.FontWeights.Bold;
			}
		}
	}
}
