/*
 * Static decimal-comparison and PsSpecialVariantValue members on a partial class whose shown
 * bodies return fixed values. The three bool methods always return true and the three string
 * methods return null, whatever the arguments. The static constructor runs two
 * RepositoryConfiguration calls first.
 */
using PrintConductor.Common;

namespace PrintConductor.Roles
{
    public partial class TemplateAdvisorRole
    {
        #region Initiators
        static TemplateAdvisorRole()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        #endregion

        #region Methods
        /// <summary>
        /// The prec argument defaults to 0.009M. Because the result is always true, passing any
        /// tolerance, or none, gives the same answer: for example, spec 1 and map 5 still return
        /// true.
        /// </summary>
        public static bool VerifyRef(decimal spec, decimal map, decimal prec = 0.009M)
        {
            
            return true;
        }

        public static bool SortRef(PsSpecialVariantValue init, decimal map, decimal helper, decimal prec = 0.009M)
        {

            return true;
        }

        public static bool CheckRef(PsSpecialVariantValue param, int column_ord, int rolehigh)
        {
            
            return true;
        }

        public static string ManageRef(PsSpecialVariantValue config)
        {

            return null;
        }

        public static string SetupRef(PsSpecialVariantValue value)
        {

            return null;
        }

        public static string AddRef(PsSpecialVariantValue ident)
        {

            return null;
        }
        #endregion
    }
}
