internal sealed class RuntimeInitializer {
        /// <summary>
        /// The only job of this type is to trigger RunProperty when the type is first touched.
        /// </summary>
        static RuntimeInitializer() {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }

        /// <summary>
        /// Touches the type, so that the static constructor has run before the caller goes on.
        /// </summary>
        internal static void Initialize() {
        }
}
