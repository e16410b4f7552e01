/*
 * An AppSettings subclass with Load and Save overrides, plus instance and static methods that take
 * an IniFile, a ClientCollection or an owner Window. Load(), Load(string), Save() and Check all
 * return true. ResetPredicate, PatchPredicate, DeletePredicate and ListPredicate all return null.
 * Two nested static holders keep delegate fields for string conversions and for index-to-item
 * conversions. Each of the three types calls StubCandidateLicense.ViewStrategy in its type
 * initializer before anything else in it runs.
 */
using System;
using Utils;
using Utils.Controls;
using System.Windows;
using PrintConductor.Mocks;
using PrintConductor.Producers;
using PrintConductor.Records;
using PrintConductor.Structs;
using PrintConductor.Clients;
using PrintConductor.Stubs;
using PrintConductor.Times;
using Common.Debug;

namespace PrintConductor.Licensing
{
    public class WorkerCandidateLicense : AppSettings
    {
        private AdvisorCollection _advisors;

        /// <summary>
        /// The updatereference argument is accepted, but the body does nothing with it. NoInlining
        /// keeps this method, and each marked method, as its own call frame, so the JIT does not
        /// fold it into its callers.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public WorkerCandidateLicense(bool updatereference)
        {

        }


        /// <summary>
        /// Returns true whatever source string is passed, including null or empty.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool Load(string from)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override bool Load()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void DestroyPredicate(bool isinit)
        {
        }

        /// <summary>
        /// Returns null, so a caller must check the result before using it as a
        /// WorkerCandidateLicense.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public WorkerCandidateLicense ResetPredicate()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void PreparePredicate(ClientCollection clients)
        {
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void UpdatePredicate()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override bool Save()
        {
            return true;
        }



        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void AwakePredicate()
        {
        }

        /// <summary>
        /// Holds two delegate fields: one maps a string to a string, the other turns
        /// PSTraceSourceOptions into a string. Its own type initializer calls ViewStrategy before
        /// either field is first read.
        /// </summary>
        private static class DelegateCache
        {
            public static Func<string, string> StringTransform;
            public static Func<FilterCollectionMock.PSTraceSourceOptions, string> OptionsToString;

            static DelegateCache()
            {
                StubCandidateLicense.ViewStrategy();
            }
        }



        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string PatchPredicate()
        {
            return null;
        }


        /// <summary>
        /// The in modifier passes the IniFile reference read-only, so the method cannot repoint the
        /// caller's variable. It returns null for any input.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal PropertyItemList DeletePredicate(in IniFile from)
        {
            return null;
        }


        /// <summary>
        /// A static variant that also takes an owner Window. It returns null whatever file or owner
        /// is passed.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static PropertyItemList ListPredicate(in IniFile from, Window owner)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Trace(string info)
        {
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool Check()
        {
            return true;
        }

        static WorkerCandidateLicense()
        {
            StubCandidateLicense.ViewStrategy();
        }

        /// <summary>
        /// A serializable singleton exposed through Instance, with delegate fields that convert
        /// between an int index and an AdditionalItemsOnCommonTab.
        /// </summary>
        [Serializable]
        private sealed class RequestMethodClass
        {
            public static readonly RequestMethodClass Instance;
            public static Func<int, AdditionalItemsOnCommonTab> IndexToItem;
            public static Func<AdditionalItemsOnCommonTab, int> ItemToIndex;

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            static RequestMethodClass()
            {
                // ViewStrategy, FlushStrategy and FactoryMethod.AddGlobal all run before Instance
                // is assigned, so Instance stays null until all three have returned. If any of
                // them throws, the type fails to initialize.
                StubCandidateLicense.ViewStrategy();
                StubCandidateLicense.FlushStrategy();
                Common.FactoryMethod.AddGlobal();
                Instance = new RequestMethodClass();
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public RequestMethodClass()
            {
            }

            /// <summary>
            /// Returns null for every index, negative ones included.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]

            internal AdditionalItemsOnCommonTab ToItem(int x)
            {

                return null;
            }


            /// <summary>
            /// Returns 0 for every item, null included.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]

            internal int ToIndex(AdditionalItemsOnCommonTab x)
            {

                return 0;
            }
        }
    }
}
