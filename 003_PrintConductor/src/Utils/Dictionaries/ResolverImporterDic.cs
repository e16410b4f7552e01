/*
 * Groups print settings: source tray, paper size, scale mode, collation, duplex, page orientation
 * and color mode. Beside them sit string and integer fields and two maps, string to int and int to
 * string. NewCollection and LoginCollection return null, and IsDefault returns true for every
 * instance.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Utils.Dictionaries
{
	public class ResolverImporterDic
	{
		public int _SystemVisitor;

		public string _ProducerVisitor;

		public SourceTrayId bridgeVisitor;

		public Dictionary<string, int> m_PoolVisitor;

		public PaperSizeId testsVisitor;

		public ScaleMode facadeVisitor;

		public int _RulesVisitor;

		public CollationMode m_ParameterVisitor;

		public DuplexMode specificationVisitor;

		public PageOrientation _ClientVisitor;

		public PrinterColorMode m_ItemVisitor;

		public string _InfoVisitor;

		public Dictionary<int, string> stateVisitor;

		public ResolverImporterDic.tagADVF m_ExpressionVisitor;

		public ResolverImporterDic()
		{
		}

		public Utils.IniFile NewCollection(string item)
		{
			return null;
		}

		public void CalcCollection(string item, Utils.IniFile pol)
		{
		}

		internal ResolverImporterDic LoginCollection()
		{
			return null;
		}

		internal void AwakeCollection(ResolverImporterDic first)
		{
		}

		internal bool IsDefault()
		{
			return true;
		}

		/// <summary>
		/// Returns true for any arguments and does not write to the ref struct.
		/// </summary>
		private static bool PatchCollection(PrintConductor.Structs.BroadcasterValueStructBuilder.RecycleLimitNotificationFrequency i, ref ResolverImporterDic.MessageCandidateAuth cfg)
		{
			return true;
		}

		static ResolverImporterDic()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		/// <summary>
		/// Auto layout lets the runtime choose the field order, so this struct cannot be passed
		/// where a fixed memory layout is needed.
		/// </summary>
		[StructLayout(LayoutKind.Auto)]
		private struct MessageCandidateAuth
		{
			public List<int> specificationSerializer;
		}

		/// <summary>
		/// Has only one named member, Both, with the value 2.
		/// </summary>
		public enum tagADVF
		{
			Both = 2
		}
	}
}
