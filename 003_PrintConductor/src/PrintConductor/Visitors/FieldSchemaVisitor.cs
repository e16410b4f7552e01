/*
 * An AppSettings subclass bound to a Profile built from "UlocalAppData" and "Print Conductor",
 * with nested helper types for delegates, a serializer singleton and a grouped item. Both Load
 * methods, GetSchema, Save and ResetSchema return true, SetSchema and CancelSchema return null,
 * and the void members have empty bodies. The constructor passes only the profile to the base.
 * PrinterSerializer creates its single instance in its static constructor after the RunProperty,
 * ListProperty, CompareEvent sequence seen elsewhere.
 */
using System;
using System.Windows;
using PrintConductor.Structs;
using Utils;
using Utils.Bridges;
using Utils.Controls;
using Utils.Profiles;
using Utils.Records;

namespace PrintConductor.Visitors
{
    public class FieldSchemaVisitor : AppSettings
    {
        private MapSerializerBridge tokenizerVisitor;
        public Action<FieldSchemaVisitor> _DecoratorVisitor;
        public Action<FieldSchemaVisitor> _RegVisitor;

        static FieldSchemaVisitor()
        {
            IssuerHelperRecord.RunProperty();
        }

        /// <summary>
        /// stripspec is not read, so every instance gets a new Profile with the same two strings.
        /// </summary>
        public FieldSchemaVisitor(bool stripspec) : base(new Profile("UlocalAppData", "Print Conductor"))
        {
        }

        /// <summary>
        /// Returns true whatever path is given, like the parameterless override below.
        /// </summary>
        public bool Load(string from)
        {
            return true;
        }

        public override bool Load()
        {
            return true;
        }

        public bool GetSchema()
        {
            return true;
        }

        internal void CreateSchema(bool isres)
        {
        }

        public FieldSchemaVisitor SetSchema()
        {
            return null;
        }

        public void DestroySchema(ModelValueStructBuilder info)
        {
        }

        internal void ReflectSchema()
        {
        }

        public override bool Save()
        {
            return true;
        }

        internal void ExcludeSchema()
        {
        }

        internal static string CancelSchema()
        {
            return null;
        }

        /// <summary>
        /// from is passed by readonly reference with in, so the method cannot reassign the caller's
        /// IniFile variable.
        /// </summary>
        public void MapSchema(in IniFile from, Window reg, PrEdNode serv, bool istoken2)
        {
        }


        private void ForgotSchema(string v)
        {
        }

        private bool ResetSchema()
        {
            return true;
        }


        /// <summary>
        /// Static holder of two delegate fields, one taking a string and one taking a
        /// NodeShutdownReason, both returning a string; both start as null.
        /// </summary>
        private static class IndexerRuleWorker
        {
            public static Func<string, string> requestSerializer;
            public static Func<BroadcasterValueStructBuilder.NodeShutdownReason, string> m_AuthenticationSerializer;

            static IndexerRuleWorker()
            {
                IssuerHelperRecord.RunProperty();
            }
        }

        /// <summary>
        /// managerSerializer is static readonly, so the static constructor is the only place it can
        /// be assigned, and it is created there once after RunProperty, ListProperty and
        /// CreatorProxy.CompareEvent.
        /// </summary>
        [Serializable]
        private sealed class PrinterSerializer
        {
            public static readonly PrinterSerializer managerSerializer;
            public static Func<Tuple<string, byte[]>, Tuple<string, object>> configSerializer;

            static PrinterSerializer()
            {
                IssuerHelperRecord.RunProperty();
                IssuerHelperRecord.ListProperty();
                CreatorProxy.CompareEvent();
                managerSerializer = new PrinterSerializer();
            }

            /// <summary>
            /// Returns null for any name-and-bytes tuple.
            /// </summary>
            internal Tuple<string, object> InsertAttribute(Tuple<string, byte[]> x)
            {
                return null;
            }
        }

        /// <summary>
        /// Groups a PageRange_PickerControl, a PropertyItemList and a string; its methods return
        /// null or do nothing.
        /// </summary>
        private sealed class InvocationProxyItem
        {
            public PageRange_PickerControl _TaskSerializer;
            public PropertyItemList _RefSerializer;
            public string composerSerializer;

            static InvocationProxyItem()
            {
                IssuerHelperRecord.RunProperty();
            }

            internal void FlushAttribute(bool cond)
            {
            }

            internal ItemBase AssetAttribute(string group)
            {
                return null;
            }

            internal PrEdNode StopAttribute(string groupName, PrEdNode node)
            {
                return null;
            }

            internal void CollectAttribute()
            {
            }
        }
    }
}
