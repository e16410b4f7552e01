/*
 * A holder of fields that the constructor leaves unassigned, so every bool starts false, every int
 * 0 and every string and list null, and requestCollection starts as Summary. It also declares the
 * PSTraceSourceOptions enum and two static helpers that return an empty string whatever they are
 * given.
 */
using System.Collections.Generic;

namespace PrintConductor.Mocks
{
    internal partial class FilterCollectionMock
    {
        /// <summary>
        /// The values are fixed explicitly at 0, 1 and 2, so Summary is also the enum's default
        /// value.
        /// </summary>
        internal enum PSTraceSourceOptions
        {
            Summary = 0,
            SummaryWithoutPages = 1,
            PerFolder = 2
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string CalculateError(string init)
        {
            return "";
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string ConcatError(PSTraceSourceOptions def)
        {
            return "";
        }

        internal bool annotationCollection;

        internal bool _MessageCollection;

        internal bool _ReaderCollection;

        internal bool m_ProccesorCollection;

        /// <summary>
        /// This collection stays null until something assigns it; the same holds for every list and
        /// string field below.
        /// </summary>
        internal global::Utils.ObservableUniqueCollection<PrintConductor.Visitors.ReponseCandidate> m_HelperCollection;

        internal bool classCollection;

        internal bool _RefCollection;

        internal bool m_PolicyCollection;

        internal bool _RegistryCollection;

        internal bool _ImporterCollection;

        internal bool m_ConnectionCollection;

        internal bool callbackCollection;

        internal bool parserCollection;

        internal bool adapterCollection;

        internal bool tokenizerCollection;

        internal bool _ManagerCollection;

        internal bool m_ContextCollection;

        internal int m_ModelCollection;

        internal bool m_ObjectCollection;

        internal List<string> m_ExpressionCollection;

        internal int m_TokenCollection;

        internal bool _AttributeCollection;

        internal string m_StatusCollection;

        internal bool m_FactoryCollection;

        internal List<string> m_ParamsCollection;

        internal bool m_StateCollection;

        internal List<PrintConductor.Visitors.RoleClientVisitor> m_IteratorCollection;

        internal List<PrintConductor.Visitors.RoleClientVisitor> _PoolCollection;

        internal List<AdditionalItemsOnCommonTab> m_AlgoCollection;

        internal bool globalCollection;

        internal string m_DispatcherCollection;

        internal List<string> itemCollection;

        internal List<string> attrCollection;

        internal List<PrintConductor.Visitors.RoleClientVisitor> rulesCollection;

        internal string _SchemaCollection;

        internal string _DatabaseCollection;

        internal string _PrototypeCollection;

        internal string _FilterCollection;

        internal bool _SpecificationCollection;

        internal ItemValues utilsCollection;
        
        /// <summary>
        /// Starts as Summary (0), because the constructor leaves it unset.
        /// </summary>
        internal PSTraceSourceOptions requestCollection;

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public FilterCollectionMock()
        {
        }

        static FilterCollectionMock()
        {
            // The runtime runs this once, before the first instance is created or any static
            // member is used.
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
