/*
 * A static class with three members that use Utils.RC. FindRef, the only public one, returns
 * default(Utils.RC) for every input. RegisterRef has an empty body, so its ref argument keeps the
 * caller's value unchanged.
 */
using PrintConductor.Common;
using PrintConductor.Stubs;

namespace PrintConductor.Watchers
{
    public static class ModelAdvisor
    {
        #region Initiators
        static ModelAdvisor()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        #endregion

        #region Methods
        private static void RegisterRef(ref string init, string ord, string consumer)
        {
            
        }

        public static Utils.RC FindRef(string init, string connection, string consumer, int visitor2_max, int end_ivk3)
        {
            return default(Utils.RC);
        }

        private static Utils.RC DisableRef(string def, ref string reg)
        {
            return default(Utils.RC);
        }
        #endregion
    }
}
