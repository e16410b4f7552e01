using System.Collections.Concurrent;

using Utils.Bridges;
using PrintConductor.Readers;

namespace PrintConductor.Exporters {
/// <summary>
/// The exporter's install step receives a logger, several flags, a name and two share modes.
/// </summary>
public class DatabasePolicyExporter : MockParamReader {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override Utils.RC OnInstallImpl (Utils.AppLogger instance, bool havepol, bool excludeproc, string counter2, Utils.UserResourceShareMode item3, Utils.UserResourceShareMode attr4, bool skipcont5) { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal override string GetUserAgent () { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Utils.RC IncludeSchema () { return null; }
        /// <summary>
        /// Runs RunProperty before the exporter's first use.
        /// </summary>
        static DatabasePolicyExporter() {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }
        /// <summary>
        /// A private helper that applies settings from an IniFile. It has its own one-time type
        /// initialization.
        /// </summary>
        private sealed class DispatcherProxyExpression {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public  DispatcherProxyExpression() {
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal void RegisterAttribute (Utils.IniFile ini) {
            }
            static DispatcherProxyExpression() {
                Utils.Records.IssuerHelperRecord.RunProperty();
            }
        }
    }
}
