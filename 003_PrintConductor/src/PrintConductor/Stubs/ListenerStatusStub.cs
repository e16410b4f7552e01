/*
 * An AppSettings subclass whose members are grouped into initialization, login, configuration
 * applying and a configuration editor. Both Load overloads, ReadValue, Save and DisableValue
 * return true at once. UpdateValue, CompareValue and RegisterValue return null, and the void
 * members have empty bodies. Three private nested helpers hold delegate slots, a shared
 * serializable instance and editor property lists. Each type's static constructor calls
 * PrepareWatcher and then DeleteWatcher; BaseReader's also calls PopWatcher and
 * DatabaseReaderAdapter.IncludeSystem.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Adapter;
using PrintConductor.Common;
using PrintConductor.Roles;
using PrintConductor.Rules;
using PrintConductor.Writers;
using Utils;
using Utils.Controls;

namespace PrintConductor.Stubs
{
    public class ListenerStatusStub : AppSettings
    {
        private SetterPredicateRule _IssuerStub;

        #region BEGIN INITIALIZATION + CLEAN-UP
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ListenerStatusStub(bool excludeparam)
        {
        }

        /// <summary>
        /// An overload beside the parameterless override. The from argument is not read, and the
        /// result is true for any value, null included.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Load(string from)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Load()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool ReadValue()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void AwakeValue(bool isv)
        {
        }

        /// <summary>
        /// Returns null on every call, so a member access on its result throws
        /// NullReferenceException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ListenerStatusStub UpdateValue()
        {
            return null;
        }
        #endregion

        #region LOGIN/LOGOUT
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ResetValue(StrategyStatus instance)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void LoginValue()
        {
        }
        #endregion

        #region CONFIGURATION APPLYING
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Save()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void FillValue()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string CompareValue()
        {
            return null;
        }
        #endregion

        #region CONFIGURATION EDITOR
        /// <summary>
        /// The in modifier passes the IniFile by read-only reference, so the callee cannot reassign
        /// the caller's variable. The method returns null for any arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static PropertyItemList RegisterValue(in IniFile from, Window pol, PrEdNode rule)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FindValue(string asset)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool DisableValue()
        {
            return true;
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        static ListenerStatusStub()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }

        private static class QueueReader
        {
            /// <summary>
            /// Static delegate fields start as null; invoking one before anything assigns it throws
            /// NullReferenceException.
            /// </summary>
            public static Func<string, string> regReader;

            public static Func<StructStatus.IndexerReader, string> m_TokenReader;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static QueueReader()
            {
                RepositoryConfiguration.PrepareWatcher();
                RepositoryConfiguration.DeleteWatcher();
            }
        }

        [Serializable]
        private sealed class BaseReader
        {
            /// <summary>
            /// Created by this field's own initializer during type initialization. That runs before
            /// the static constructor body below, so the shared instance already exists when
            /// PrepareWatcher is called.
            /// </summary>
            public static readonly BaseReader m_BridgeReader = new BaseReader();
            /// <summary>
            /// Has the same input and output types as MoveProduct: a string paired with bytes goes
            /// in, and a string paired with an object comes out. MoveProduct itself returns null
            /// for any tuple.
            /// </summary>
            public static Func<Tuple<string, byte[]>, Tuple<string, object>> workerReader;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static BaseReader()
            {
                RepositoryConfiguration.PrepareWatcher();
                RepositoryConfiguration.DeleteWatcher();
                RepositoryConfiguration.PopWatcher();
                DatabaseReaderAdapter.IncludeSystem();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal Tuple<string, object> MoveProduct(Tuple<string, byte[]> x) => null;
        }

        private sealed class OrderAttributeMapping
        {
            public PageRangeListItem methodReader;
            public PropertyItemList objectReader;
            public string decoratorReader;
            public PropertyItemList serviceReader;

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void ReadProduct(bool cond)
            {
            }

            /// <summary>
            /// This lookup and UpdateProduct both return null for any group name or node, so
            /// callers never get an ItemBase or PrEdNode back.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal ItemBase AwakeProduct(string group) => null;

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal PrEdNode UpdateProduct(string groupName, PrEdNode node) => null;

            [MethodImpl(MethodImplOptions.NoInlining)]
            static OrderAttributeMapping()
            {
                RepositoryConfiguration.PrepareWatcher();
                RepositoryConfiguration.DeleteWatcher();
            }
        }
    }
}
