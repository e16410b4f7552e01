/*
 * Holds four preview-pane switches and moves them to and from an INI file. CountTag returns an
 * instance already loaded through Get, and FindTag copies all four flags from another instance.
 */
namespace PrintConductor.Structs
{
	public class PreviewPaneOptions : TaskProcessor.Communicator.Tp_Base
    {
        public bool m_AdapterImporter = false;
		public bool collectionImporter = false;
		public bool m_DatabaseImporter = false;
		public bool _GlobalImporter = false;

		public static PreviewPaneOptions CountTag(Utils.IniFile ini, string section, string key = null)
		{
			var obj = new PreviewPaneOptions();
			obj.Get(ini, section, key);
			return obj;
		}

		public void FindTag(PreviewPaneOptions value)
		{
			this.m_AdapterImporter = value.m_AdapterImporter;
			this.collectionImporter = value.collectionImporter;
			this.m_DatabaseImporter = value.m_DatabaseImporter;
			this._GlobalImporter = value._GlobalImporter;
		}

        /// <summary>
        /// Keys are always read from the Interface section: the section and entryNamePrefix
        /// arguments are not used, and a missing key gives false.
        /// </summary>
        public override void Get(Utils.IniFile ini, string section, string entryNamePrefix = null)
		{
			this.m_AdapterImporter = ini.GetBool("Interface", "ShowPreviewPane", false);
			this.collectionImporter = ini.GetBool("Interface", "PP_ShowPageNumber", false);
			this.m_DatabaseImporter = ini.GetBool("Interface", "PP_ShowPageSize", false);
			this._GlobalImporter = ini.GetBool("Interface", "PP_ShowAttachmentList", false);
		}

        /// <summary>
        /// Writes the same four keys that Get reads, so a saved instance reloads unchanged.
        /// </summary>
        public override void Set(Utils.IniFile ini, string section, string entryNamePrefix = null)
		{
			ini.SetBool("Interface", "ShowPreviewPane", this.m_AdapterImporter);
			ini.SetBool("Interface", "PP_ShowPageNumber", this.collectionImporter);
			ini.SetBool("Interface", "PP_ShowPageSize", this.m_DatabaseImporter);
			ini.SetBool("Interface", "PP_ShowAttachmentList", this._GlobalImporter);
		}
	}
}
