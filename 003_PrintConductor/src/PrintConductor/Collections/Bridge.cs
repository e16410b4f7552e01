/*
 * Runs the publisher container descriptor's test registration when Bridge's static constructor
 * runs.
 */
using PrintConductor.Descriptors;
namespace PrintConductor.Collections
{
    internal static class Bridge
    {
        static Bridge()
        {
            // Runs at most once, as the runtime guarantees for static constructors.
            PublisherContainerDescriptor.RegisterTest();
        }
    }
}
