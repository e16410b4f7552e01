using System.Windows;

namespace Utils.Bridges
{
	internal class CreatorProxy
	{
		internal static void CompareEvent()
		{
		}

		/// <summary>
		/// This runs once per type, before the first use. RunProperty is called before
		/// ListProperty.
		/// </summary>
		static CreatorProxy()
		{
            Records.IssuerHelperRecord.RunProperty();
            Records.IssuerHelperRecord.ListProperty();
        }

		public CreatorProxy()
		{
            // Each new instance calls ListProperty again. The static constructor has already run
            // both calls by the time this line runs.
            Records.IssuerHelperRecord.ListProperty();
        }

		private static bool m_WriterProxy;
	}
}
