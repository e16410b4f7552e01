/*
 * Plain holder for a path string passed to the constructor and a boolean flag set by callers.
 */
namespace PrintConductor.Consumers
{
	public class ContainerComparator
	{
		public string m_ComparatorComparator;
		public bool modelComparator;
		
		public ContainerComparator (string path)
		{
			m_ComparatorComparator = path;
		}
	}
}
