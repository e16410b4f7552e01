/*
 * Defines a WPF window whose state is a flag, a list of (string, FileType, integer) entries, a
 * list of (string, ERetcode) results, an InterpreterMerchantProperty and a string. The click-style
 * handlers take RoutedEventArgs. Four helpers follow the try shape, returning a bool together with
 * a string out parameter. CallStruct takes a FileType, two integers and a map from FileType to a
 * pair of integers. A nested serializable class holds one shared instance and a Func that turns a
 * key and its list of strings into one string.
 */
using PrintConductor.Composer;
using PrintConductor.Properties;
using PrintConductor.Serialization;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows;

namespace PrintConductor.Shared
{
    public partial class Attribute : Window
    {
        internal bool _Config;
        /// <summary>
        /// Each entry pairs a string with a Utils.FileType and an integer.
        /// </summary>
        internal List<Tuple<string, Utils.FileType, int>> composer;
        /// <summary>
        /// Each entry pairs a string with a Utils.ERetcode.
        /// </summary>
        internal List<Tuple<string, Utils.ERetcode>> listener;
        private InterpreterMerchantProperty _Reader;
        private string m_Decorator;

        static Attribute()
        {
            BroadcasterStruct.InterruptError();
        }

        /// <summary>
        /// Returns true on every call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool TestStruct()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void NewStruct()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Attribute()
        {
        }

        #region Event Handlers
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CalcStruct(object reference, RoutedEventArgs connection)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void IncludeStruct(object asset, RoutedEventArgs second)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void DestroyStruct(object asset, RoutedEventArgs ivk)
        {
        }
        #endregion

        #region Event Helpers
        /// <summary>
        /// Sets v to null and returns true. A true result therefore does not mean the out string is
        /// non-null, so callers still need a null check.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool StopStruct(out string v)
        {
            v = null;
            return true;
        }

        /// <summary>
        /// Follows the same shape as StopStruct: setup is null and the result is true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool GetStruct(out string setup)
        {
            setup = null;
            return true;
        }

        /// <summary>
        /// key is always null, even though the result is true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool CompareStruct(out string key)
        {
            key = null;
            return true;
        }

        /// <summary>
        /// item is always null, even though the result is true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool DisableStruct(out string item)
        {
            item = null;
            return true;
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CallStruct(Utils.FileType info, int no__attr, int remove_CAt, Dictionary<Utils.FileType, Tuple<int, int>> col2)
        {
        }

        #region Nested Classes
        [Serializable]
        private sealed class PoolProxy
        {
            /// <summary>
            /// This single instance is built in the type initializer after the three setup calls,
            /// so any use of the nested class sees it already set.
            /// </summary>
            public static readonly Attribute.PoolProxy _StrategyProxy;
            public static Func<KeyValuePair<string, List<string>>, string> attributeProxy;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static PoolProxy()
            {
                BroadcasterStruct.InterruptError();
                BroadcasterStruct.RateError();
                FieldStruct.ChangeTests();
                _StrategyProxy = new Attribute.PoolProxy();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public PoolProxy()
            {
            }

            /// <summary>
            /// Returns null for every key and list, because x is not read. Its signature matches
            /// the Func type of attributeProxy.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string RegisterError(KeyValuePair<string, List<string>> x)
            {
                return null;
            }
        };
        #endregion
    }
}
