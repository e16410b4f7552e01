using System.Runtime.CompilerServices;
using PrintConductor.Serialization;
using Utils;

namespace PrintConductor.Mappers
{
    public abstract partial class RepositoryAuthenticationMapper : InstallInfo
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal UserResourceShareMode OrderException()
        {
            return (UserResourceShareMode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void DefineException(UserResourceShareMode info)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal UserResourceShareMode LogoutException()
        {
            return (UserResourceShareMode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void ManageException(UserResourceShareMode instance)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool ConnectException() => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool ResolveException() => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool RunException() => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool VerifyException() => true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual ERetcode OnInstall(
            bool isinit,
            bool insertcounter,
            string comp,
            UserResourceShareMode config2,
            UserResourceShareMode last3)
        {
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void OnSave_InstallInfoData(ref InstallInfoData first, IniFile b)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PatchException(string first, string result)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ERetcode PopException(out string asset)
        {
            asset = null;
            return (ERetcode)(object)null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string FillException(ref GlobalRefFilter res) => null;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void MoveException(ref GlobalRefFilter task)
        {
        }

        static RepositoryAuthenticationMapper()
        {
            BroadcasterStruct.InterruptError();
        }

        private class StateStruct : AppSettings
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public StateStruct(bool isconfig, string connection)
            {
            }

            static StateStruct()
            {
                BroadcasterStruct.InterruptError();
            }
        }
    }
}
