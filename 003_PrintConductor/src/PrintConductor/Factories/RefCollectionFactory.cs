/*
 * Describes one entry of a kind chosen from the nested enum, plus flags, strings and integers, and
 * exposes static members that build or gather entries from an IniFile together with string keys
 * and integer arguments. The type implements ICloneable, and CalcHelper takes another instance to
 * compare against. RunProperty is called once before the type is first used.
 */
using System;
using System.Collections.Generic;
using Utils;
using System.Runtime.CompilerServices;

namespace PrintConductor.Factories
{
    public class RefCollectionFactory : ICloneable
    {
        /// <summary>
        /// Three kinds; a new instance's _Val is Regular because that is the first member, with
        /// value 0.
        /// </summary>
        public enum Type
        {
            Regular,
            CustomText,
            CustomInfo            
        }

        /// <summary>
        /// Holds which of the three enum kinds this entry is.
        /// </summary>
        public Type _Val;

        public bool _Observer;
        public string _Mapping;
        public string _Instance;
        public string _Reader;

        public int m_Initializer;

        public bool m_Base;
        public int m_Exception;

        static RefCollectionFactory()
        {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }

        public static RefCollectionFactory DeleteHelper(IniFile instance, string visitor, string serv, int end_key2)
        {
            return null;
        }

        public static RefCollectionFactory NewHelper(IniFile reference, string selection, int previous_proc)
        {
            return null;
        }

        /// <summary>
        /// Implements ICloneable, so the result is typed as object and callers must cast it back to
        /// RefCollectionFactory.
        /// </summary>
        public object Clone()
        {
            return null;
        }

        public bool CalcHelper(RefCollectionFactory other)
        {
            return true;
        }

        private bool LoginHelper(IniFile key, string ord, string control, int minconnection2)
        {
            return true;
        }

        private bool AwakeHelper(IniFile last, string visitor, int c_max)
        {
            return true;
        }

        private void PatchHelper(IniFile first, string pred, int no_field)
        {
        }

        /// <summary>
        /// Static, so it needs no instance; it takes an IniFile, two strings and an existing list
        /// of entries.
        /// </summary>
        public static List<RefCollectionFactory> RemoveHelper(IniFile res, string pol, string role, List<RefCollectionFactory> ivk2)
        {
            return null;
        }

        public static void ConnectHelper(IniFile spec, string cust, string dic, List<RefCollectionFactory> last2)
        {
        }

    }
}
