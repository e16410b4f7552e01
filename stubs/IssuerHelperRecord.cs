// Stand-in for the obfuscator's runtime as the app's own classes call it (WindowCommands, the
// value converters, Utils.Bridges.CreatorProxy, which is internal to the app): RunProperty and
// ListProperty would prepare the runtime, SetupProperty(n) reports whether it is ready, and
// VerifyProperty(n) hands out a hidden string. Nothing here is hidden or decoded: there is nothing
// to prepare, the runtime is always ready, and each string is a stable token made from its
// number, so that the same number always gives the same text. The calls stay where the code makes
// them.
using System.Globalization;

namespace Utils.Records
{
    internal static class IssuerHelperRecord
    {
        internal static void RunProperty()
        {
        }

        internal static void ListProperty()
        {
        }

        internal static bool SetupProperty(int check)
        {
            return true;
        }

        internal static string VerifyProperty(int id)
        {
            return "s" + id.ToString(CultureInfo.InvariantCulture);
        }
    }
}
