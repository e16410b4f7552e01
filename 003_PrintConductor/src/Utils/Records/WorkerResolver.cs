/*
 * Holds a measurement unit, a flag and an integer. Name, Key and UpdateCollection each return
 * null.
 */
namespace Utils.Records
{
	internal class WorkerResolver
	{
		internal Measurement.Unit m_ConsumerResolver;

		internal bool _PredicateResolver;

		internal int _ProcResolver;

		internal string Name()
		{
			return null;
		}

		internal string Key
		{
			get
			{
				return null;
			}
		}

		public WorkerResolver()
		{
		}

		private string UpdateCollection()
		{
			return null;
		}

		static WorkerResolver()
		{
			IssuerHelperRecord.RunProperty();
		}
	}
}
