/*
 * Declares an internal type that keeps a list of strings and a string token, with members taking
 * string lists, single keys and IniFile objects; its static constructor calls
 * IssuerHelperRecord.RunProperty once, before the type is first used.
 */
using System.Collections.Generic;
using System.Windows;
using Utils;
using System.Runtime.CompilerServices;

namespace PrintConductor.Exporters
{
	internal class QueuePolicyExporter
	{
		/// <summary>
		/// Private list that belongs to each instance; no shown member assigns it, so it stays null
		/// until something sets it.
		/// </summary>
		private List<string> registry;
		internal string m_Token;

		static QueuePolicyExporter()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		internal List<string> CollectHelper()
		{
			return null;
		}

		private void RegisterHelper(List<string> values)
		{
		}

		internal bool ValidateHelper()
		{
			return true;
		}

		internal void InsertHelper(string key)
		{
		}

		internal void FlushHelper(List<string> last)
		{
		}

		internal void AssetHelper(IniFile init)
		{
		}

		internal void StopHelper(IniFile task)
		{
		}
	}
}
