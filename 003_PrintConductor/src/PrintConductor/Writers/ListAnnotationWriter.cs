/*
 * Declares a writer base class holding logger, string, numeric and flag state, two
 * layout-controlled structs and a private record type, plus query and formatting methods. None of
 * the method bodies reads the fields or arguments. Boolean methods return true, numeric ones 0,
 * string and RegistryKey ones null, and the rest the default of their return type. The class,
 * GlobalBaseCollection and PropertyWatcherRecord each call RegisterTest from a static constructor.
 * CallbackWatcher derives from this class and sees its protected members.
 */
namespace PrintConductor.Writers
{
    #region Using Directives

    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using Microsoft.Win32;

    using Utils;
    #endregion

    public partial class ListAnnotationWriter
    {
        protected Utils.XmlLogger m_PrototypeWatcher;

        /// <summary>
        /// Readonly, so only a ListAnnotationWriter constructor or initializer can set it;
        /// subclasses such as CallbackWatcher may read it but not assign it. The same holds for
        /// baseWatcher and _InvocationWatcher.
        /// </summary>
        protected readonly string m_ParamWatcher;

        protected readonly int baseWatcher;

        protected readonly int _InvocationWatcher;

        /// <summary>
        /// Protected and writable, so unlike the readonly fields above, subclasses may change this
        /// flag at any time.
        /// </summary>
        protected bool _AnnotationWatcher;

        private List<string> _TokenWatcher;

        #region Global properties

        /// <summary>
        /// Explicit layout overlays the fields: containerModel spans bytes 0 to 3, and each byte
        /// field aliases one of them. On little-endian hardware, containerModel = 0x11223344 reads
        /// back as tokenModel 0x44, m_CallbackModel 0x33, contextModel 0x22 and managerModel 0x11.
        /// Writing any byte field changes the matching part of the uint.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct GlobalBaseCollection
        {
            [FieldOffset(0)]
            public uint containerModel;

            [FieldOffset(0)]
            internal byte tokenModel;

            [FieldOffset(1)]
            internal byte m_CallbackModel;

            [FieldOffset(2)]
            internal byte contextModel;

            [FieldOffset(3)]
            internal byte managerModel;

            /// <summary>
            /// This runs separately from the outer class's static constructor, so RegisterTest may
            /// be reached from both types.
            /// </summary>
            static GlobalBaseCollection()
            {
                global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public bool InitTest()
            {
                return true;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            private int SelectTest(byte enditem)
            {
                return 0;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            [System.Runtime.CompilerServices.SpecialName]
            public bool SearchTest()
            {
                return true;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            [System.Runtime.CompilerServices.SpecialName]
            public UserResourceShareMode DisableTest()
            {
                // DisableTest and the Settings getter both give default(UserResourceShareMode) and
                // read none of the overlaid fields.
                return default(UserResourceShareMode);
            }

            public UserResourceShareMode Settings
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
                get
                {
                    return default(UserResourceShareMode);
                }
            }
        }
        #endregion

        #region PropertyWatcherRecord

        /// <summary>
        /// Private and sealed, so only ListAnnotationWriter can create or use it. VerifyTest
        /// accepts any string, null included, without comparing it to codeModel.
        /// </summary>
        private sealed class PropertyWatcherRecord
        {
            static PropertyWatcherRecord()
            {
                global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="PropertyWatcherRecord"/> class.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public PropertyWatcherRecord()
            {
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal bool VerifyTest(string x)
            {
                return true;
            }

            public string codeModel;
        }
        #endregion

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        protected RegistryKey MapBase()
        {
            return null;
        }

        #region Struct ParamModel

        /// <summary>
        /// Pack = 1 removes padding, but three uints are already 4-byte aligned, so the offsets
        /// stay 0, 4 and 8 and the marshalled size is 12 bytes either way.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ParamModel
        {
            public uint m_BaseModel;
            
            public uint m_InvocationModel;
            
            public uint _AnnotationModel;
        }
        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ListAnnotationWriter"/> class.
        /// </summary>
        /// <param name="init">The init value.</param>
        /// <param name="custstart">The custstart value.</param>
        /// <param name="offset_serv">The offset-serv value.</param>
        /// <param name="isfirst2">The isfirst2 value.</param>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ListAnnotationWriter(string init, int custstart, int offset_serv, bool isfirst2)
        {
        }

        static ListAnnotationWriter()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion

        #region Methods

        #region Public Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool ViewParam()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public XmlDocCommentLocation FindParam(int minvar1 = 6)
        {
            // default(XmlDocCommentLocation) comes back for every count. Whether that is null or a
            // zero value depends on how the type is declared.
            return default(XmlDocCommentLocation);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public XmlDocCommentLocation SortParam(string ident, int previous_cfg = 6)
        {
            return default(XmlDocCommentLocation);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private XmlDocCommentLocation InvokeParam(string key, string selection, string util)
        {
            return default(XmlDocCommentLocation);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public virtual bool PrepareCallback(string param)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool ConcatParam(string last, string b, string control)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string ListParam(string setup, string cont)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool CallParam(string instance, out uint map)
        {
            map = 0;
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private int RegisterParam(char param)
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private byte RevertParam(string first)
        {
            return 0;
        }
        #endregion

        #region Private Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool CalcBase(string last, ref uint second)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool LoginBase(uint start_param)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string AssetBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string RateBase(int res_Z = 6)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string CollectBase(string value)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string WriteBase(string res)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void PushBase(string setup)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool ChangeBase(string config)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string RestartBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string RemoveBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string ResolveBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static string RunBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static string MoveBase()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string ValidateBase(string last, int remove_COLAt, int indexOf_dic,
                                          int positioncfg2, string selection3,
                                          int key4, string res5, string v6 = null)
        {
            return null;
        }
        #endregion

        #endregion
    }
}
