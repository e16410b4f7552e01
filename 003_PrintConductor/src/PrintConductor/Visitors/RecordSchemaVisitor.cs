using System;
using System.Collections.Concurrent;

namespace PrintConductor.Visitors
{
	internal class RecordSchemaVisitor
	{
        /// <summary>
        /// This is read once, during type initialization, from the assembly's first (manifest)
        /// module. Every token lookup below resolves against this module.
        /// </summary>
        internal static ModuleHandle _ConnectionProxy = typeof(RecordSchemaVisitor).Assembly.GetModules()[0].ModuleHandle;

        /// <summary>
        /// Turns a metadata token into a type handle. The token must refer to a type in that
        /// module.
        /// </summary>
        internal static RuntimeTypeHandle MapEvent(int token)
		{
			return _ConnectionProxy.GetRuntimeTypeHandleFromMetadataToken(token);
		}

		/// <summary>
		/// Same as MapEvent, but for field tokens. A type token passed here does not resolve as a
		/// field.
		/// </summary>
		internal static RuntimeFieldHandle PushEvent(int token)
		{
			return _ConnectionProxy.GetRuntimeFieldHandleFromMetadataToken(token);
		}
	}
}
