/*
 * Holds related values in public fields: two strings, two integers, a long, a flag, a DateTime, an
 * optional DateTime, a DicMerchantProperty and two values typed inside InfoBridgeStruct. Its type
 * initializer calls BroadcasterStruct.InterruptError once, before first use.
 */
using PrintConductor.Serialization;
using System;
using System.Runtime.CompilerServices;

namespace PrintConductor.Filters
{
    public class HelperRefFilter
    {

        #region "Fields"


        #region "Constructors"

        static HelperRefFilter()
        {
            BroadcasterStruct.InterruptError();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public HelperRefFilter()
        {
        }

        #endregion

        public string _System;

        public string _Method;

        public int m_Repository;

        public long _Indexer;

        public DateTime m_Schema;

        public Properties.DicMerchantProperty mapper;

        public int callback;

        public bool m_Message;

        /// <summary>
        /// Because this field is nullable, null can mark an absent time. m_Schema cannot do this,
        /// since an unset DateTime holds DateTime.MinValue.
        /// </summary>
        public DateTime? proc;

        public Structs.InfoBridgeStruct.StreamAccess stateClient;

        public Structs.InfoBridgeStruct.Status _ClientClient;

        #endregion "Fields"

    }

}
