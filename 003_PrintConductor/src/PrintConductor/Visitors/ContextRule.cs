/*
 * Extends SystemValueResolver with internal methods, and inherits the resolver's protected fields
 * and its virtual TestInterpreter. Its bool methods return true and put default values in their
 * out parameters. Its static constructor calls IssuerHelperRecord.RunProperty.
 */
using PrintConductor.Resolver;
using Utils;

namespace PrintConductor.Visitors {
	internal class ContextRule : SystemValueResolver {

		/// <summary>
		/// var12 and asset3 are inputs only; whatever their values, last and counter receive the
		/// enum's zero value, comp receives false and v4 receives null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal bool PushPolicy(out UserResourceShareMode last, out UserResourceShareMode counter, out bool comp, UserResourceShareMode var12, UserResourceShareMode asset3, out string v4) {
			last = default(UserResourceShareMode);
			counter = default(UserResourceShareMode);
			comp = false;
			v4 = null;
			return true;
		}

		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal bool SelectPolicy(string param, string counter) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void DefinePolicy(ComboBoxState info) {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static bool CheckPolicy(UserResourceShareMode key) {
			return true;
		}

		static ContextRule() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}
	}
}
