using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Readers;
using Utils.Records;


namespace PrintConductor.Expressions
{
    public class RequestResolver {
        string authenticationResolver;
        /// <summary>
        /// The getter always returns null and the setter ignores its value, so an assigned path
        /// never reads back. NoInlining keeps each accessor a separate call.
        /// </summary>
        public string LogFilePath{[MethodImpl(MethodImplOptions.NoInlining)]get {return null;}[MethodImpl(MethodImplOptions.NoInlining)]set {;}}

        /// <summary>
        /// Runs RunProperty once, before the first RequestResolver is created.
        /// </summary>
        static RequestResolver() {
            IssuerHelperRecord.RunProperty();
        }

        public RequestResolver() {
        }
    }
}
