/*
 * A WPF IValueConverter whose Convert and ConvertBack both return null for every input, so a
 * binding that uses it gets null in both directions. Its static constructor calls two
 * RepositoryConfiguration methods once, before the type is first used.
 */
using System;
using System.Globalization;
using System.Text;
using System.Windows.Data;
using PrintConductor.Common;

namespace PrintConductor.Composer
{
    public class UtilsConfigurationComp : IValueConverter
    {
        #region Initiators
        static UtilsConfigurationComp()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        #endregion

        #region Methods
        object IValueConverter.Convert(object key, Type cont, object serv, CultureInfo token2)
        {
            return null;
        }

        object IValueConverter.ConvertBack(object param, Type ord, object consumer, CultureInfo reference2)
        {
            return null;
        }
        #endregion
    }
}
