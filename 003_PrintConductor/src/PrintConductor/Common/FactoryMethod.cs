/*
 * Runs the StubCandidateLicense calls when the type is first set up and again on each
 * construction, and gives internal callers AddGlobal, which forwards to UpdateMethod.
 */
using PrintConductor.Licensing;

namespace PrintConductor.Common
{
	partial class FactoryMethod
	{
		static private bool tokenMethod = false;
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		static internal void AddGlobal()
		{
			UpdateMethod();
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public FactoryMethod()
		{
			StubCandidateLicense.FlushStrategy();
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		static FactoryMethod()
		{
			// The type initializer runs once, before any instance exists, so ViewStrategy comes
			// before every FlushStrategy call.
			StubCandidateLicense.ViewStrategy();
			
			StubCandidateLicense.FlushStrategy();
		}
	}
}
