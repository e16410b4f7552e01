/*
 * Holds a file type, a string and an integer; RegisterCollection returns null for any FilesInfo.
 */
namespace Utils.Records
{
	internal class UtilsHelperRecord
	{
		internal FileType _QueueResolver;

		internal string repositoryResolver;

		internal int databaseResolver;

		internal string RegisterCollection(FilesInfo def)
		{
			return null;
		}

		public UtilsHelperRecord()
		{
		}

		static UtilsHelperRecord()
		{
			IssuerHelperRecord.RunProperty();
		}
	}
}
