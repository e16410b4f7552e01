/*
 * Record with three fields whose static constructor calls ConnectImporter once, before the type is
 * first used.
 */
namespace PrintConductor.Records
{
    internal class EventAuthenticationRecord
    {
        internal Utils.FileType _StateTag;
        internal string configurationTag;
        internal int algoTag;
        /// <summary>
        /// Always returns null, whatever it is passed.
        /// </summary>
        internal string VisitDic(Utils.FilesInfo instance) => null;

        static EventAuthenticationRecord()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
