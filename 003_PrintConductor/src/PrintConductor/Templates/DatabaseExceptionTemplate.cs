/*
 * CallbackClient whose MapRef returns true for every string; the static constructor first calls
 * BroadcasterStruct.InterruptError.
 */
using PrintConductor.Properties;

namespace PrintConductor.Templates
{
    internal class DatabaseExceptionTemplate : CallbackClient
    {
        static DatabaseExceptionTemplate()
        {
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }

        public override bool MapRef(string res)
        {
            return true;
        }
    }
}
