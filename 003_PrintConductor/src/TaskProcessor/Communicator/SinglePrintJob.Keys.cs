namespace TaskProcessor.Communicator
{
	partial class SinglePrintJob
	{
		/// <summary>
		/// Section and key names of the job INI and of the conversion options and results; each
		/// value is the constant's own name, so writer and reader agree, but for a document's copies
		/// and custom text, which come from the item's own settings (FileEntry_SeparateSettings,
		/// written under MAIL_INFO_SECTION) under the names it writes.
		/// </summary>
		internal const string SINGLE_JOB_FOLDER_PREFIX = "SINGLE_JOB_FOLDER_PREFIX";
		internal const string MAIL_INFO_SECTION = "MAIL_INFO_SECTION";
		internal const string LEAVE_PDF_AS_IS = "LEAVE_PDF_AS_IS";
		internal const string PDF_PASSWORD = "PDF_PASSWORD";
		internal const string RESULT_FILES = "RESULT_FILES";
		internal const string RESULT_FILE = "RESULT_FILE";
		internal const string SOURCE_FILES = "SOURCE_FILES";
		internal const string FILE_NAME = "FILE_NAME";
		internal const string SOURCE_FILE_NAME = "SOURCE_FILE_NAME";
		internal const string COPIES_PER_DOC = "Copies";
		internal const string CUSTOM_TEXT = "CustomText";
		internal const string MARGINS_IN_CM_LRT = "MARGINS_IN_CM_LRT";
		internal const string MARGINS_IN_CM_B = "MARGINS_IN_CM_B";
		internal const string DELETE_AFTER_PRINT = "DELETE_AFTER_PRINT";
		internal const string START_JOB_UID = "START_JOB_UID";
		internal const string IGNORE_LAST_JOB_UID = "IGNORE_LAST_JOB_UID";
	}
}
