/*
 * Message type holding a unit, a flag and a counter, with Key, Name and RemoveDic all returning
 * null.
 */
namespace Utils.Messages
{
    internal class DefinitionMessage
    {
        internal Measurement.Unit _BridgeTag;
        internal bool _CreatorTag = false;
        internal int m_MerchantTag = 0;
        internal string Key => null;
        internal string Name() => null;

        private string RemoveDic() => null;

        static DefinitionMessage()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
