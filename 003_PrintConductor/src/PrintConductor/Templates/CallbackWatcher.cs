/*
 * Extends ListAnnotationWriter with helpers over UserResourceShareMode that report success without
 * inspecting their inputs. TestBase fills its out parameters with fixed values. Like its base
 * class, it calls PublisherContainerDescriptor.RegisterTest from its own static constructor, so
 * each of the two types triggers one call on first use.
 */
namespace PrintConductor.Templates
{
    #region Using Directives

    using global::PrintConductor.Utils;
    using global::PrintConductor.Writers;

    #endregion

    internal class CallbackWatcher : ListAnnotationWriter
    {
        #region Constructors and Destructors

        static CallbackWatcher()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion

        #region Internal Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal bool TestBase(out UserResourceShareMode res, out UserResourceShareMode counter,
                               out bool helper, UserResourceShareMode cont2,
                               UserResourceShareMode cust3, out string asset4)
        {
            // Every out parameter must be assigned before returning. Both modes come back as
            // default(UserResourceShareMode), helper as true and asset4 as null, independent of
            // cont2 and cust3.
            res = default(UserResourceShareMode);
            counter = default(UserResourceShareMode);
            helper = true;
            asset4 = null;

            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal bool ComputeBase(string reference, string cont)
        {
            // True for any pair of strings, null or empty included.
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CompareBase(RecycleBinItemState info)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool NewBase(UserResourceShareMode res)
        {
            // Being static, it needs no writer instance, and it answers true for every mode value.
            return true;
        }
        #endregion
    }
}
