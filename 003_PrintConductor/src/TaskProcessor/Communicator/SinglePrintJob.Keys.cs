namespace TaskProcessor.Communicator
{
	partial class SinglePrintJob
	{
		/// <summary>
		/// Section and key names of the job INI and of the conversion options and results; each
		/// value is the constant's own name, so writer and reader agree.
		/// </summary>
		const string SINGLE_JOB_FOLDER_PREFIX = "SINGLE_JOB_FOLDER_PREFIX";
		const string MAIL_INFO_SECTION = "MAIL_INFO_SECTION";
		const string LEAVE_PDF_AS_IS = "LEAVE_PDF_AS_IS";
		const string PDF_PASSWORD = "PDF_PASSWORD";
		const string RESULT_FILES = "RESULT_FILES";
		const string RESULT_FILE = "RESULT_FILE";
		const string SOURCE_FILES = "SOURCE_FILES";
		const string FILE_NAME = "FILE_NAME";
		const string SOURCE_FILE_NAME = "SOURCE_FILE_NAME";
		const string COPIES_PER_DOC = "COPIES_PER_DOC";
		const string CUSTOM_TEXT = "CUSTOM_TEXT";
		const string MARGINS_IN_CM_LRT = "MARGINS_IN_CM_LRT";
		const string MARGINS_IN_CM_B = "MARGINS_IN_CM_B";
		const string DELETE_AFTER_PRINT = "DELETE_AFTER_PRINT";
		const string START_JOB_UID = "START_JOB_UID";
		const string IGNORE_LAST_JOB_UID = "IGNORE_LAST_JOB_UID";
	}
}
