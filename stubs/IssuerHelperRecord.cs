// Stand-in for the obfuscator's runtime, which the tree does not hold: RuntimeInitializer's
// static constructor calls RunProperty. The runtime would prepare the obfuscator's hidden strings
// and checks; nothing here is hidden or decoded, so there is nothing for it to prepare.
namespace Utils.Records
{
	internal static class IssuerHelperRecord
	{
		internal static void RunProperty()
		{
		}
	}
}
