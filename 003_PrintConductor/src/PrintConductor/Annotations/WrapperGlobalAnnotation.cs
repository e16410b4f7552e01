/*
 * Static methods over decimal and LanguageVersion arguments that return fixed answers: AddPolicy,
 * PostPolicy and OrderPolicy return true for any input, and PreparePolicy, LogoutPolicy and
 * RatePolicy return null. The static constructor calls
 * Utils.Records.IssuerHelperRecord.RunProperty once, before the type is first used.
 */
using Utils.Helpers.Math;

namespace PrintConductor.Annotations {
	public partial class WrapperGlobalAnnotation {

		/// <summary>
		/// The 0.009M default for prec is copied into each caller at compile time, so changing it
		/// only takes effect once callers are rebuilt; the result is true whatever the inputs.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static bool AddPolicy(decimal last, decimal ivk, decimal prec = 0.009M) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static bool PostPolicy(LanguageVersion res, decimal map, decimal dir, decimal prec = 0.009M) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static bool OrderPolicy(LanguageVersion info, int visitor, int remove_POOLAt) {
			return true;
		}
		/// <summary>
		/// Returns null for every LanguageVersion, so a caller must handle a null string.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static string PreparePolicy(LanguageVersion v) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static string LogoutPolicy(LanguageVersion ident) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static string RatePolicy(LanguageVersion ident) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public WrapperGlobalAnnotation() {
		}

		static WrapperGlobalAnnotation() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}
	}
}
