using PrintConductor.Mappers;
using PrintConductor.Serialization;
using System.Runtime.CompilerServices;
using Utils;

namespace PrintConductor.Items
{
    public class TokenClient : RepositoryAuthenticationMapper
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ERetcode OnInstall(
            bool compareasset,
            bool requiresivk,
            string serv,
            UserResourceShareMode config2,
            UserResourceShareMode param3)
        {
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override string GetUserAgent() => null;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ERetcode ChangeVal()
        {
            return (ERetcode)(object)null;
        }

        static TokenClient()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
