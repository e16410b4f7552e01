namespace PrintConductor.Specifications
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;

    internal class MessageTokenizer
    {
        private static bool _ProductTokenizer;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void PatchMessage()
        {
        }

        #region Constructor(s)
        [MethodImpl(MethodImplOptions.NoInlining)]
        public MessageTokenizer()
        {
            // Each new instance pops another connection from the shared consumer.
            Utils.Consumers.TestThreadConsumer.PopConnection();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static MessageTokenizer()
        {
            // Runs once before the first use of the type, so the importer is connected before any
            // connection is popped here or in the instance constructor.
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
            Utils.Consumers.TestThreadConsumer.PopConnection();
        }
        #endregion Constructor(s)
    } // MessageTokenizer {Class}
} // PrintConductor.Specifications {Namespace}
