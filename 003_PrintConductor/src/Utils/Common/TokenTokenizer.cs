namespace Utils.Common
{
    using System;
    using System.Runtime.CompilerServices;

    internal class TokenTokenizer
    {
        internal static ModuleHandle _FactoryTokenizer;
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static RuntimeTypeHandle StartMessage(int token)
        {
            // The token must name a type in that module; field tokens belong in SortMessage.
            return _FactoryTokenizer.GetRuntimeTypeHandleFromMetadataToken(token);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static RuntimeFieldHandle SortMessage(int token)
        {
            return _FactoryTokenizer.GetRuntimeFieldHandleFromMetadataToken(token);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public TokenTokenizer()
        {
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        static TokenTokenizer()
        {
            // Resolution is tied to the first module of this assembly, so every token passed below
            // must come from that module's metadata.
            _FactoryTokenizer = typeof(TokenTokenizer).Assembly.GetModules()[0].ModuleHandle;
        }
    } // TokenTokenizer {Class}
} // Utils.Common {Namespace}
