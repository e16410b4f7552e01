// Stand-in for the obfuscator's runtime hooks that the app's static constructors call
// (Properties.Settings, Properties.Resources, ImageSourceConverter, Common.FactoryMethod). The
// runtime would prepare the obfuscator's hidden strings and checks before first use; nothing
// here is hidden or decoded, so there is nothing for it to prepare, and the calls stay where the
// code makes them.
namespace PrintConductor.Licensing
{
    internal static class StubCandidateLicense
    {
        internal static void ViewStrategy()
        {
        }

        internal static void FlushStrategy()
        {
        }
    }
}
