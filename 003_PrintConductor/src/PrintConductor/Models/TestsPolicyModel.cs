/*
 * Holds a policy record as public fields: strings, counters, a string-to-string map, a
 * ResolverImporterDic of print settings, and values typed from InfoImporter and
 * ObjectProxyExpression.
 */
using System.Collections.Generic;
using PrintConductor.Expressions;
using Utils;
using Utils.Dictionaries;

namespace PrintConductor.Models
{
	public class TestsPolicyModel
	{
		public TestsPolicyModel()
		{
		}

		/// <summary>
		/// The runtime runs this once, before the first instance or static member is used, so
		/// IssuerHelperRecord.RunProperty runs before any field is read.
		/// </summary>
		static TestsPolicyModel()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		public string attrVisitor;

		public string resolverVisitor;

		public int visitorVisitor;

		public int m_RuleVisitor;

		public long _ImporterVisitor;

		public Dictionary<string, string> m_SerializerVisitor;

		public RC _ProxyVisitor;

		public int _CandidateVisitor;

		public ResolverImporterDic m_ValueVisitor;

		public int _SchemaVisitor;

		public int _GlobalVisitor;

		public InfoImporter.MtomBinaryDataType m_PolicyVisitor;

		public bool _InvocationVisitor;

		public InfoImporter.MtomBinaryDataType attributeVisitor;

		public ObjectProxyExpression.ClientSerializer propertyVisitor;

		public ObjectProxyExpression.Status m_InterpreterVisitor;
	}
}
