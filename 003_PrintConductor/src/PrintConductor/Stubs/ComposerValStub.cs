/*
 * Calls BroadcasterStruct.InterruptError once, when the runtime first initializes this type.
 */
using PrintConductor.Serialization;

namespace PrintConductor.Stubs
{
    internal static class ComposerValStub
    {
        static ComposerValStub()
        {
            // An exception thrown here reaches callers wrapped in TypeInitializationException.
            BroadcasterStruct.InterruptError();
        }
    }
}
