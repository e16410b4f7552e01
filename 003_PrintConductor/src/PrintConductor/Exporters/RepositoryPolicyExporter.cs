/*
 * Value converter for WPF bindings whose Convert and ConvertBack return null for every input, so a
 * binding using it gets null in both directions. The static constructor first runs
 * IssuerHelperRecord.RunProperty.
 */
using System;
using System.Windows.Data;
using Utils.Records;

namespace PrintConductor.Exporters
{
    public class RepositoryPolicyExporter : System.Windows.Data.IValueConverter
    {
        /// <summary>
        /// The runtime runs this once, before the first instance is created or any static member is
        /// used, so RunProperty runs before any conversion.
        /// </summary>
        static RepositoryPolicyExporter()
        {
            IssuerHelperRecord.RunProperty();
        }

        public RepositoryPolicyExporter()
        {
        }

        public object Convert(object value, System.Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        public object ConvertBack(object last, System.Type cust, object res, System.Globalization.CultureInfo setup2)
        {
            return null;
        }
    }
}
