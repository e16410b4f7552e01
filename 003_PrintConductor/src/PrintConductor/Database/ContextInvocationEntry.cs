/*
 * Declares a WPF ValidationRule that bindings can attach to check input, and its static
 * constructor runs a shared helper call before the type is first used.
 */
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Globalization;
using System.Windows;
using System.CodeDom;

namespace PrintConductor.Database
{
	public class ContextInvocationEntry : ValidationRule
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public override ValidationResult Validate(object value, CultureInfo cultureInfo)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public ContextInvocationEntry()
		{
		}
		static ContextInvocationEntry()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}
	}
}
