/*
 * Treats two InfoBridgeStruct items as equal when Size, Name and the file name of Archive match,
 * ignoring its folder; every item hashes to 0, so hashed lookups compare through Equals.
 */
using System.Collections.Generic;
using System.IO;
using PrintConductor.Mappers;
using PrintConductor.Structs;

namespace PrintConductor.Connections
{
    internal class DescriptorInstanceConnector : IEqualityComparer<InfoBridgeStruct>
    {
        static DescriptorInstanceConnector()
        {
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }

        public bool Equals(InfoBridgeStruct init, InfoBridgeStruct selection)
        {
            return init.Size == selection.Size
                && Path.GetFileName(init.Archive) == Path.GetFileName(selection.Archive)
                && init.Name == selection.Name;
        }

        public int GetHashCode(InfoBridgeStruct def)
        {
            return 0;
        }
    }
}
