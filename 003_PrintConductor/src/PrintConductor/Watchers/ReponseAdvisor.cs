/*
 * A WPF IValueConverter that returns null from both Convert and ConvertBack for any value, target
 * type, parameter or culture. Its static constructor calls two RepositoryConfiguration methods
 * once, before the type is first used.
 */
using PrintConductor.Common;
using System;
using System.Globalization;
using System.Text;
using System.Windows.Data;

namespace PrintConductor.Watchers
{
    public class ReponseAdvisor : IValueConverter
    {
        #region Initiators
        static ReponseAdvisor()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        #endregion

        #region Methods
        object IValueConverter.Convert(object init, Type vis, object rule, CultureInfo asset2)
        {
            return null;
        }

        object IValueConverter.ConvertBack(object info, Type cfg, object control, CultureInfo pol2)
        {
            return null;
        }
        #endregion
    }
}
