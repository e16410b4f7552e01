using System;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;

using Utils.Records;

namespace Utils.Polices {
    /// <summary>
    /// The static constructor runs IssuerHelperRecord.RunProperty once per app domain, before the
    /// first access to a static member of this class.
    /// </summary>
    internal static class WorkerPolicy {
        static WorkerPolicy() => IssuerHelperRecord.RunProperty();
    }
}

namespace PrintConductor.Expressions {
    /// <summary>
    /// Value converter for screen bindings.
    /// </summary>
    public class PrototypeProxyExpression : IValueConverter {
        /// <summary>
        /// The explicit interface implementation means Convert is reachable only through an
        /// IValueConverter reference, as the binding engine uses it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture) => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public PrototypeProxyExpression() {
        }

        /// <summary>
        /// Runs once, before the converter is first constructed.
        /// </summary>
        static PrototypeProxyExpression() => IssuerHelperRecord.RunProperty();

    }
}
