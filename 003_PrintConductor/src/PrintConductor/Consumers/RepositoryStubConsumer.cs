/*
 * Stores settings as public fields, typed as tray, paper size, scale, duplex, orientation and
 * color mode values plus two dictionaries. Its methods return fixed results and read no fields.
 * The static constructor runs the same PrepareWatcher-then-DeleteWatcher sequence as
 * ConnectionStub.
 */
using PrintConductor.Common;
using PrintConductor.Roles.StructStatus;
using System;
using System.Collections.Generic;
using Utils;

namespace PrintConductor.Consumers
{
    public class RepositoryStubConsumer
    {
        static RepositoryStubConsumer()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
        
        public Int32 _StateStub;
        public String m_HelperStub;
        public SourceTrayId _GetterStub;

        public Dictionary<String, Int32> adapterStub;
        public PaperSizeId annotationStub;
        public ScaleMode dispatcherStub;
        public Int32 collectionStub;
        public DuplexMode m_ProducerStub;
        public PageOrientation _ProxyStub;
        public PrinterColorMode m_InvocationStub;
        public String _ClassStub;
        public Dictionary<Int32, String> m_SerializerStub;

        /// <summary>
        /// Returns null for any input, so callers must check for null before using the IniFile.
        /// </summary>
        public IniFile DeleteAttribute(String i)
        {
            return null;
        }

        public void CountAttribute(string config, IniFile caller)
        {
        }

        /// <summary>
        /// Returns null rather than a copy of this instance.
        /// </summary>
        internal RepositoryStubConsumer AssetAttribute()
        {
            return null;
        }

        internal void ComputeAttribute(RepositoryStubConsumer config)
        {
        }

        /// <summary>
        /// Returns true whatever the field values are.
        /// </summary>
        internal Boolean IsDefault()
        {
            return true;
        }

        struct CallbackAttributeMapping
        {
            public List<Int32> _ProductReader;
        }

        /// <summary>
        /// Ignores both arguments and returns true; the ref token's list is left unchanged.
        /// </summary>
        static Boolean FlushAttribute(TemplateReader param, ref CallbackAttributeMapping token)
        {
            return true;
        }
    }
}
