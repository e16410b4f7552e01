/*
 * Implements the WPF System.Windows.IDataObject contract with fixed answers: every GetDataPresent
 * overload reports true, while GetData, GetFormats and CompareReponse give null and SetData keeps
 * nothing. A nested StateReader class declares Win32 and ole32 entry points for locking a global
 * memory handle, wrapping it in a lock-bytes object and creating a compound document over it. It
 * also declares the sequential-layout classes and COM interfaces those calls exchange. Every type
 * here runs the same two RepositoryConfiguration calls from its static constructor before first
 * use.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;

namespace PrintConductor.Stubs
{
    public class ItemAdvisor : IDataObject
    {

        static ItemAdvisor()
        {
            Common.RepositoryConfiguration.PrepareWatcher();
            Common.RepositoryConfiguration.DeleteWatcher();
        }

        /// <summary>
        /// Because only System.Runtime.InteropServices is imported, not its ComTypes namespace, the
        /// bare IDataObject here resolves to System.Windows.IDataObject, the same type as
        /// customerAdvisor below, while m_GlobalAdvisor is the distinct COM variant.
        /// </summary>
        private IDataObject comparatorAdvisor;
        private System.Runtime.InteropServices.ComTypes.IDataObject m_GlobalAdvisor;
        private System.Windows.IDataObject customerAdvisor;
        private System.Reflection.MethodInfo m_ImporterAdvisor;
        
        /// <summary>
        /// The passed data object is not stored, so the fields above keep their null defaults.
        /// </summary>
        public ItemAdvisor(System.Windows.IDataObject value_counter)
        {
        }

        /// <summary>
        /// Each GetData overload gives null whatever format is asked for.
        /// </summary>
        public object GetData(Type init)
        {
            return default;
        }

        public object GetData(string asset)
        {
            return default;
        }

        public object GetData(string spec, bool isvisitor)
        {
            return default;
        }

        public MemoryStream CompareReponse(string var1, int reg_X)
        {
            return default;
        }

        /// <summary>
        /// All three GetDataPresent overloads report true for any format, so a caller that checks
        /// GetDataPresent("Text") and then calls GetData("Text") receives null.
        /// </summary>
        public bool GetDataPresent(Type task)
        {
            return true;
        }

        public bool GetDataPresent(string setup)
        {
            return true;
        }

        public bool GetDataPresent(string ident, bool iscounter)
        {
            return true;
        }

        /// <summary>
        /// Both overloads give null rather than an empty array, so callers that enumerate the
        /// result must test for null first.
        /// </summary>
        public string[] GetFormats()
        {
            return default;
        }

        public string[] GetFormats(bool verifyparam)
        {
            return default;
        }

        /// <summary>
        /// The SetData overloads discard their arguments, so data set here is never visible through
        /// GetData.
        /// </summary>
        public void SetData(object first)
        {
        }

        public void SetData(Type info, object col)
        {
        }

        public void SetData(string ident, object second)
        {
        }

        public void SetData(string ident, object attr, bool skipres)
        {
        }

        /// <summary>
        /// Holds the native declarations; the private GlobalLock import is reachable only from
        /// inside this class.
        /// </summary>
        private class StateReader
        {
            /// <summary>
            /// PreserveSig is left at its default here, so failure comes back as IntPtr.Zero rather
            /// than as an exception.
            /// </summary>
            [DllImport("kernel32.dll", EntryPoint = "GlobalLock")]
            private static extern IntPtr SortProduct(IntPtr value);

            /// <summary>
            /// With PreserveSig false, a failing HRESULT is thrown as an exception and the native
            /// out pointer becomes the return value; the bool is marshaled as a four-byte Win32
            /// BOOL and sets whether releasing the lock bytes also frees the handle.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "CreateILockBytesOnHGlobal", PreserveSig = false)]
            public static extern WatcherAttributeMapping CheckProduct(IntPtr key, bool isattr);

            /// <summary>
            /// Recovers the global memory handle behind a lock-bytes object, so its contents can be
            /// locked and read once a document has been written into it.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "GetHGlobalFromILockBytes", CharSet = CharSet.Auto, PreserveSig = false)]
            public static extern IntPtr ManageProduct(WatcherAttributeMapping def);

            /// <summary>
            /// Builds a compound document on top of the lock-bytes object; the two uint values go
            /// through unchanged as the mode flags and the reserved argument, in that order.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "StgCreateDocfileOnILockBytes", CharSet = CharSet.Unicode, PreserveSig = false)]
            public static extern MapperReader SetupProduct(WatcherAttributeMapping spec, uint attr_low, uint end_helper);

            static StateReader()
            {
                Common.RepositoryConfiguration.PrepareWatcher();
                Common.RepositoryConfiguration.DeleteWatcher();
            }

            /// <summary>
            /// Sequential layout keeps the two ints in declaration order, eight bytes in all,
            /// matching a native pair of 32-bit values.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class TokenizerPredicateRule
            {
                public int paramsReader;
                public int visitorReader;

                static TokenizerPredicateRule()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            /// <summary>
            /// Same shape as TokenizerPredicateRule: two 32-bit ints, in declared order.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class ProcWriter
            {
                public int _ParameterReader;
                public int m_DatabaseReader;

                static ProcWriter()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            /// <summary>
            /// A count followed by an array of FactoryReader entries.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class InterceptorConfigurationComp
            {
                public uint creatorReader;
                public FactoryReader[] pageReader;

                static InterceptorConfigurationComp()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            /// <summary>
            /// Field order defines the native layout, so fields must not be reordered, inserted or
            /// removed without changing the native side to match.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class FactoryReader
            {
                public uint _ExceptionReader;
                public Guid interpreterReader;
                public ProcWriter descriptorReader;
                public TokenizerPredicateRule _RuleReader;
                public uint _RepositoryReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME _RegistryReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME _ClientReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME _ContextReader;
                public uint accountReader;
                public uint _WriterReader;
                /// <summary>
                /// With no CharSet on this class the default is Ansi, so the name occupies an
                /// inline buffer of 260 single-byte characters; a longer string is cut to fit,
                /// leaving room for the terminating null.
                /// </summary>
                [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
                public string _InstanceReader;

                static FactoryReader()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            /// <summary>
            /// Same field sequence as FactoryReader, but CharSet.Unicode makes its 260-character
            /// name buffer take 520 bytes, so the two record types differ in total size.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
            public sealed class RulesPredicateRule
            {
                public uint setterReader;
                public AnnotationStatusStub[] _PropertyReader;

                static RulesPredicateRule()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
            public sealed class AnnotationStatusStub
            {
                public uint m_RequestReader;
                public Guid expressionReader;
                public ProcWriter m_MessageReader;
                public TokenizerPredicateRule broadcasterReader;
                public uint _ComposerReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME _AuthenticationReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME resolverReader;
                public System.Runtime.InteropServices.ComTypes.FILETIME m_ThreadReader;
                public uint _TokenizerReader;
                public uint rulesReader;
                [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
                public string _IssuerReader;

                static AnnotationStatusStub()
                {
                    Common.RepositoryConfiguration.PrepareWatcher();
                    Common.RepositoryConfiguration.DeleteWatcher();
                }
            }

            /// <summary>
            /// The storage interface that SetupProduct returns. With an IUnknown-based interface,
            /// calls bind by position in the vtable, not by name, so the declaration order of these
            /// methods must follow the native interface exactly; renaming is harmless, reordering
            /// misroutes every call after the change.
            /// </summary>
            [ComImport]
            [Guid("0000000B-0000-0000-C000-000000000046")]
            [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
            public interface MapperReader
            {
                /// <summary>
                /// Failing HRESULTs from methods of a ComImport interface surface as exceptions,
                /// because PreserveSig is not set on them.
                /// </summary>
                [return: MarshalAs(UnmanagedType.Interface)]
                System.Runtime.InteropServices.ComTypes.IStream DeleteList([In, MarshalAs(UnmanagedType.BStr)] string first, [In, MarshalAs(UnmanagedType.U4)] int counter, [In, MarshalAs(UnmanagedType.U4)] int minfilter, [In, MarshalAs(UnmanagedType.U4)] int caller2);

                [return: MarshalAs(UnmanagedType.Interface)]
                System.Runtime.InteropServices.ComTypes.IStream CountList([In, MarshalAs(UnmanagedType.BStr)] string var1, IntPtr pol, [In, MarshalAs(UnmanagedType.U4)] int dic, [In, MarshalAs(UnmanagedType.U4)] int previous_second2);

                [return: MarshalAs(UnmanagedType.Interface)]
                MapperReader AssetList([In, MarshalAs(UnmanagedType.BStr)] string var1, [In, MarshalAs(UnmanagedType.U4)] int sum_vis, [In, MarshalAs(UnmanagedType.U4)] int positionutil, [In, MarshalAs(UnmanagedType.U4)] int column_counter2);

                [return: MarshalAs(UnmanagedType.Interface)]
                MapperReader ComputeList([In, MarshalAs(UnmanagedType.BStr)] string last, IntPtr pol, [In, MarshalAs(UnmanagedType.U4)] int offset_pool, IntPtr info2, [In, MarshalAs(UnmanagedType.U4)] int pol3Low);

                /// <summary>
                /// Takes a count with a Guid array, a pointer and a destination storage of the same
                /// interface type.
                /// </summary>
                void CopyTo(int length_v, [In, MarshalAs(UnmanagedType.LPArray)] Guid[] map, IntPtr filter, [In, MarshalAs(UnmanagedType.Interface)] MapperReader t2);

                void FlushList([In, MarshalAs(UnmanagedType.BStr)] string var1, [In, MarshalAs(UnmanagedType.Interface)] MapperReader second, [In, MarshalAs(UnmanagedType.BStr)] string helper, [In, MarshalAs(UnmanagedType.U4)] int remove_VISITOR2At);

                void PopList(int initmin);

                void Revert();

                void InitList([In, MarshalAs(UnmanagedType.U4)] int column_param, IntPtr token, [In, MarshalAs(UnmanagedType.U4)] int version_pool, [MarshalAs(UnmanagedType.Interface)] out object pol2);

                void TestList([In, MarshalAs(UnmanagedType.BStr)] string param);

                void InsertList([In, MarshalAs(UnmanagedType.BStr)] string info, [In, MarshalAs(UnmanagedType.BStr)] string reg);

                void SelectList([In, MarshalAs(UnmanagedType.BStr)] string i, [In] System.Runtime.InteropServices.ComTypes.FILETIME caller, [In] System.Runtime.InteropServices.ComTypes.FILETIME temp, [In] System.Runtime.InteropServices.ComTypes.FILETIME setup2);

                /// <summary>
                /// The Guid is passed by reference, so it is handed to the native method as a
                /// pointer to the 16-byte value.
                /// </summary>
                void PublishList([In] ref Guid config);

                void RunList(int start_item, int mean_second);

                /// <summary>
                /// The out STATSTG is filled by the native side; the int selects flags for the
                /// call.
                /// </summary>
                void PrepareList(out System.Runtime.InteropServices.ComTypes.STATSTG value, int indexOfcol);
            }

            /// <summary>
            /// The lock-bytes interface that CheckProduct creates and ManageProduct and
            /// SetupProduct consume; as with MapperReader, method order fixes the vtable slots.
            /// </summary>
            [ComImport]
            [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
            [Guid("0000000A-0000-0000-C000-000000000046")]
            public interface WatcherAttributeMapping
            {
                /// <summary>
                /// The 64-bit offsets are marshaled as unsigned eight-byte values and counts as
                /// four-byte values, matching the native widths.
                /// </summary>
                void InterruptList([In, MarshalAs(UnmanagedType.U8)] long info_end, [Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] byte[] caller, [In, MarshalAs(UnmanagedType.U4)] int nextpool, [Out, MarshalAs(UnmanagedType.LPArray)] int[] res2);

                void CollectList([In, MarshalAs(UnmanagedType.U8)] long param_Ptr, IntPtr counter, [In, MarshalAs(UnmanagedType.U4)] int position_rule, [Out, MarshalAs(UnmanagedType.LPArray)] int[] item2);

                void ReflectList();

                void GetList([In, MarshalAs(UnmanagedType.U8)] long endident);

                void LogoutList([In, MarshalAs(UnmanagedType.U8)] long flags_instance, [In, MarshalAs(UnmanagedType.U8)] long max_counter, [In, MarshalAs(UnmanagedType.U4)] int util);

                void CalculateList([In, MarshalAs(UnmanagedType.U8)] long res_Z, [In, MarshalAs(UnmanagedType.U8)] long indexOf_vis, [In, MarshalAs(UnmanagedType.U4)] int min_util);

                void PrepareList(out System.Runtime.InteropServices.ComTypes.STATSTG info, [In, MarshalAs(UnmanagedType.U4)] int vis_max);
            }
        }
    }

}
