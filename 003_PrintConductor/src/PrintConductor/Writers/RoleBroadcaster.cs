/*
 * Settings class built on Utils.AppSettings whose Load and Save overrides, and the Load(string)
 * overload, report success by returning true without reading or writing anything here. Apart from
 * ListSingleton, which stores an OrderManagerAuth, the other methods either do nothing or return a
 * constant null or true.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Windows;
using Utils.Constants;
using PrintConductor.ImageConverterApi;
using PrintConductor.Authentication;
using PrintConductor.Writers;
using PrintConductor.Utilities;
using PrintConductor.Printing;
using PrintConductor.Attributes;
using PrintConductor.Models;

namespace PrintConductor.Writers
{
    public class RoleBroadcaster : Utils.AppSettings
    {
        #region Private members

        /// <summary>
        /// Nested helper whose constructor does not create m_BroadcasterModel, so the list stays
        /// null until assigned.
        /// </summary>
        private sealed class ConsumerContextDic
        {
            public ConsumerContextDic()
            {

            }

            public List<Tuple<string, string>> m_BroadcasterModel;

            internal void ForgotTest(Tuple<string, string, string> x)
            {
            }
        }

        private PrintConductor.Attributes.Broadcaster _Broadcaster;
        private OrderManagerAuth _OrderManagerAuth;
        internal Action<RoleBroadcaster> _PoolBroadcaster;
        internal Action<RoleBroadcaster> m_DescriptorBroadcaster;

        #endregion

        #region Publiic Methods

        public RoleBroadcaster(bool verifyparam)
            : base()
        {
        }

        public bool Load(string from)
        {
            return true;
        }

        public override bool Load()
        {
            return true;
        }


        #endregion

        #region Private Interface

        internal void InvokeSingleton(bool keyopen)
        {
        }

        /// <summary>
        /// Returns null whether or not an instance is given.
        /// </summary>
        public RoleBroadcaster ConcatSingleton(Broadcaster? instance = null)
        {
            return null;
        }

        public void ListSingleton(InvocationBaseModel? last)
        {
            // Accepts only an OrderManagerAuth; null or any other InvocationBaseModel subtype
            // makes the as-cast yield null and the ?? throws, leaving the previous
            // _OrderManagerAuth unchanged.
            _OrderManagerAuth = (last as OrderManagerAuth) ?? throw new Exception("Failed to add MS Auth");
        }

        internal void CallSingleton()
        {
        }

        public override bool Save()
        {
            return true;
        }

        internal void RegisterSingleton()
        {

        }

        internal static string RevertSingleton()
        {
            return null;
        }


        #endregion

        #region Diagnostics Apis

        /// <summary>
        /// The in modifier passes the IniFile reference read-only; the method returns null
        /// regardless of its contents.
        /// </summary>
        internal Utils.Controls.PropertyItemList CalcPrototype(in Utils.IniFile from)
        {
            return null;
        }
        #endregion

        private bool LoginPrototype()
        {
            return true;
        }
    }
}
