/*
 * Turns integer metadata tokens into runtime type and field handles, resolved against the first
 * module of the assembly that declares ListClientRecord.
 */
using System;
using System.Runtime.CompilerServices;

namespace PrintConductor.Records
{
	class ListClientRecord
	{
		/// <summary>
		/// Cached once when the type is initialized, so every token lookup uses this same module.
		/// </summary>
		internal static System.ModuleHandle m_IteratorMethod = typeof(ListClientRecord).Assembly.GetModules()[0].ModuleHandle;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static System.RuntimeTypeHandle SortGlobal(int token)
		{
			return m_IteratorMethod.GetRuntimeTypeHandleFromMetadataToken(token);
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static System.RuntimeFieldHandle SetupGlobal(int token)
		{
			return m_IteratorMethod.GetRuntimeFieldHandleFromMetadataToken(token);
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public ListClientRecord()
		{
		}
	}
}
