/*
 * A WPF ValidationRule whose Validate override returns null for every value and culture.
 */
using System.Windows.Controls;
using System.Globalization;
using PrintConductor.Licensing;
using PrintConductor.Stubs;

namespace PrintConductor.Stubs
{
    public class ServerParameterStub : ValidationRule
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ServerParameterStub()
        {
        }

        /// <summary>
        /// The runtime runs this once, before the first ServerParameterStub is created, and it
        /// calls StubCandidateLicense.ViewStrategy.
        /// </summary>
        static ServerParameterStub()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
