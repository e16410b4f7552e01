/*
 * A static holder whose type initializer calls PublisherContainerDescriptor.RegisterTest before
 * any member runs. Its three methods take their arguments without reading them, and the two that
 * return ERetcode give back that enum's default value.
 */
namespace PrintConductor.Collections
{
    using global::PrintConductor.Utils;

    public static class IndexerBaseCollection
    {
        #region Constructors and Destructors

        /// <summary>
        /// The runtime runs this once, before the first use of any static member, so RegisterTest
        /// has already run by the time OrderParam returns.
        /// </summary>
        static IndexerBaseCollection()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion

        #region Methods

        #region Private Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void CountParam(ref string param, string second, string comp)
        {
        }
        #endregion

        #region Public Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static ERetcode OrderParam(string instance, string result, string filter, int ord2_size, int asset3_Y)
        {
            // Yields the zero value of ERetcode whatever the three strings and two sizes hold.
            return default(ERetcode);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static ERetcode FlushParam(string i, ref string counter)
        {
            return default(ERetcode);
        }
        #endregion

        #endregion
    }
}
