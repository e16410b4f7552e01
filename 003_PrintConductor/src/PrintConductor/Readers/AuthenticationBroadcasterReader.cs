/*
 * Exposes static checks that answer true for any decimal inputs and tolerance, plus a
 * LabelScopeKind lookup that returns null. The type initializer calls RegisterTest once before
 * first use.
 */
namespace PrintConductor.Readers
{
    public partial class AuthenticationBroadcasterReader
    {
        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="AuthenticationBroadcasterReader"/> class.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public AuthenticationBroadcasterReader()
        {
        }

        static AuthenticationBroadcasterReader()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion

        #region Methods

        #region Public Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static bool CloneParam(decimal res, decimal vis, decimal prec = 0.009m)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static bool FillParam(LabelScopeKind first, decimal selection, decimal field, decimal prec = 0.009m)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string CheckParam(LabelScopeKind param)
        {
            // Returns null for every LabelScopeKind value, so callers get no text for any kind.
            return null;
        }
        #endregion

        #endregion
    }
}
