namespace TaskProcessor.Communicator
{
	partial class Communicator
	{
		/// <summary>
		/// Values of the "__hid_cmd__" key: the task process dispatches on them, and answers the
		/// counting commands under the same names in its [Extractor] section.
		/// </summary>
		public const string NCMD_GET_FROM_XLS = "NCMD_GET_FROM_XLS";
		public const string NCMD_GET_FILE_METADATA = "NCMD_GET_FILE_METADATA";
		public const string NCMD_GET_ATTACHMENTS = "NCMD_GET_ATTACHMENTS";
		public const string NCMD_GET_PAGE_COUNT = "NCMD_GET_PAGE_COUNT";
		public const string NCMD_GET_PAGE_COUNT2 = "NCMD_GET_PAGE_COUNT2";
	}
}
