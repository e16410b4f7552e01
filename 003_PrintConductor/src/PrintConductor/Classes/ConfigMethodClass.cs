/*
 * Holds one editable snapshot of print settings (copies, page range, trays, paper size, scaling,
 * duplex, orientation, color, custom texts, watermarks, page collage and printer profile), seeded
 * from the main window's current print state. MapSingleton writes the snapshot into an IniFile
 * section, and a list held by the application can limit which settings are written. CallSingleton
 * copies another instance field by field, which gives CalculateSingleton a clone. IsDefault
 * compares the snapshot with the main window's live state to tell whether anything differs.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using PrintConductor.Definitions;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using TaskProcessor.Communicator;
using Utils;

namespace PrintConductor.Classes {
    public class ConfigMethodClass {
        /// <summary>
        /// Only member is Both = 2, so the default value 0 has no name; IsDefault treats 0 as
        /// unchanged, and MapSingleton writes the raw integer.
        /// </summary>
        public enum ComposerWrapperStructBuilder { Both = 2 }

        public int m_StructWrapper;

        public string m_ObserverWrapper;

        public SourceTrayId serverWrapper;

        /// <summary>
        /// Tray assignment per key, held as this instance's own dictionary so edits never reach the
        /// source dictionary it was copied from.
        /// </summary>
        public Dictionary<string, int> m_ServiceWrapper;

        public PaperSizeId _MerchantWrapper;

        public ScaleMode workerWrapper;

        public int _ClassWrapper;

        public DuplexMode _RuleWrapper;

        public PageOrientation m_StubWrapper;

        public PrinterColorMode m_PredicateWrapper;

        public string m_ValWrapper;

        /// <summary>
        /// Numbered extra texts; each entry is written as "CustomText_{key}", so key 3 gives the
        /// ini key "CustomText_3".
        /// </summary>
        public Dictionary<int, string> _PoolWrapper;

        public ComposerWrapperStructBuilder _ProducerWrapper;

        public Tp_WatermarkList _AccountWrapper;

        public Tp_PagesCollage _PrototypeWrapper;

        public Tp_PrinterProfile issuerWrapper;

        /// <summary>
        /// Needs the main window to be an Advisor; the null-forgiving cast throws at the next
        /// dereference otherwise.
        /// </summary>
        public ConfigMethodClass() {
            PublisherStrategy evt = (Application.Current.MainWindow as Advisor)!.m_Event;
            m_StructWrapper = evt.ps.copies;
            m_ObserverWrapper = ((TaskInvoker)evt).pageRange;
            serverWrapper = evt.ps.paperSourceForDocument;
            // Copy constructor: later edits to this dictionary leave evt.ps.trayIdForPages
            // unchanged, and a null source would throw here.
            m_ServiceWrapper = new(evt.ps.trayIdForPages);
            _MerchantWrapper = evt.ps.paperSizeID;
            workerWrapper = evt.ps.scaleMode;
            _ClassWrapper = evt.ps.zoomPercent;
            _RuleWrapper = evt.ps.duplexMode;
            m_StubWrapper = evt.ps.pageOrientation;
            m_PredicateWrapper = evt.ps.colorMode;
            // Optional extras start null, and IsDefault counts null as unchanged, so a fresh
            // instance matches the live state.
            m_ValWrapper = default;
            _PoolWrapper = default;
            _ProducerWrapper = default;
            _AccountWrapper = default;
            _PrototypeWrapper = default;
            issuerWrapper = default;
        }

        /// <summary>
        /// Builds a new IniFile and fills section init with this snapshot through MapSingleton.
        /// </summary>
        public IniFile MoveSingleton(string init) {
            IniFile file = new();
            MapSingleton(init, file);
            return file;
        }

        /// <summary>
        /// Each setting is written only when CompareSingleton lets its key through, so one filter
        /// list decides which parts of the snapshot end up in the section.
        /// </summary>
        public void MapSingleton(string init, IniFile token) {
            PublisherMethod com;
            // Assigning the struct's only field makes com definitely assigned without a
            // constructor call.
            com.paramMethod = (Application.Current as IssuerStatusSchema)!._InvocationStrategy.databaseStrategy;
            if(CompareSingleton(WriterStrategy.Enum0.Copies, ref com)) token.SetInt(init, "Copies", m_StructWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.DuplexMode, ref com)) token.SetInt(init, "DuplexMode", (int)_RuleWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.PageOrientation, ref com)) token.SetInt(init, "PageOrientation", (int)m_StubWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.PageRange, ref com)) token.SetString(init, "PageRange", m_ObserverWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.PaperSource, ref com)) token.SetInt(init, "SourceTrayID", (int)serverWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.TrayIdForPages, ref com)) token.Set_StringIntPairsDict(init, "TrayIdForPages", m_ServiceWrapper);
            if(CompareSingleton(WriterStrategy.Enum0.PaperSize, ref com)) token.SetInt(init, "PaperSizeID", (int)_MerchantWrapper);
            // Zoom level is stored under the same key as scale mode, so the two are always written
            // together.
            if(CompareSingleton(WriterStrategy.Enum0.ScaleMode, ref com)) {
                token.SetInt(init, "ScaleMode", (int)workerWrapper);
                token.SetInt(init, "ZoomLevel", _ClassWrapper);
            }
            if(CompareSingleton(WriterStrategy.Enum0.ColorMode, ref com)) token.SetInt(init, "ColorMode", (int)m_PredicateWrapper);
            // Custom text is skipped while null, even when its key is allowed.
            if(CompareSingleton(WriterStrategy.Enum0.CustomText, ref com) && m_ValWrapper != default) token.SetString(init, "CustomText", m_ValWrapper);
            // Numbered custom texts bypass the key filter and are written whenever the dictionary
            // has entries.
            if(!_PoolWrapper.IsNullOrEmpty()) foreach(int key in _PoolWrapper!.Keys) token.SetString(init, $"CustomText_{key}", _PoolWrapper[key]);
            if(CompareSingleton(WriterStrategy.Enum0.Watermarks, ref com)) {
                // Watermark mode goes to the fixed section "AdditionalWatermarks", not to init.
                token.SetInt("AdditionalWatermarks", "additionalWatermarksMode", (int)_ProducerWrapper);
                _AccountWrapper?.Set(token, "AdditionalWatermarks");
            }
            if(CompareSingleton(WriterStrategy.Enum0.PagesCollage, ref com)) _PrototypeWrapper?.Set(token, "PagesCollage", "");
            if(CompareSingleton(WriterStrategy.Enum0.PrinterProfile, ref com)) issuerWrapper?.Set(token, "PrinterProfile");
            if(CompareSingleton(WriterStrategy.Enum0.Watermarks, ref com)) _AccountWrapper?.Set(token, "AdditionalWatermarks");
        }

        /// <summary>
        /// Returns a copy: the new instance is first seeded from live state, then overwritten with
        /// every field of this one.
        /// </summary>
        internal ConfigMethodClass CalculateSingleton() {
            ConfigMethodClass config = new();
            config.CallSingleton(this);
            return config;
        }

        /// <summary>
        /// Dictionaries are copied, and watermark, collage and profile objects are filled through
        /// Assign, so the two instances share no mutable member.
        /// </summary>
        internal void CallSingleton(ConfigMethodClass init) {
            m_StructWrapper = init.m_StructWrapper;
            m_ObserverWrapper = init.m_ObserverWrapper;
            serverWrapper = init.serverWrapper;
            m_ServiceWrapper = new(init.m_ServiceWrapper);
            _MerchantWrapper = init._MerchantWrapper;
            workerWrapper = init.workerWrapper;
            _ClassWrapper = init._ClassWrapper;
            _RuleWrapper = init._RuleWrapper;
            m_StubWrapper = init.m_StubWrapper;
            m_PredicateWrapper = init.m_PredicateWrapper;
            m_ValWrapper = init.m_ValWrapper;
            // An empty source dictionary becomes null here, matching the null-or-empty test in
            // IsDefault.
            _PoolWrapper = init._PoolWrapper.IsNullOrEmpty() ? default : new(init._PoolWrapper);
            _ProducerWrapper = init._ProducerWrapper;
            if(init._AccountWrapper != default) {
                // An existing target object is reused, and a new one is made only when the target
                // is null.
                _AccountWrapper ??= new();
                _AccountWrapper.Assign(init._AccountWrapper);
            }
            else _AccountWrapper = default;
            if(init._PrototypeWrapper != default) {
                _PrototypeWrapper ??= new();
                _PrototypeWrapper.Assign(init._PrototypeWrapper);
            }
            else _PrototypeWrapper = default;
            if(init.issuerWrapper != default) {
                issuerWrapper ??= new();
                issuerWrapper.Assign(init.issuerWrapper);
            }
            else issuerWrapper = default;
        }

        /// <summary>
        /// Returns true only when every field equals the main window's live value and every
        /// optional extra is unset, empty or equal to its live counterpart.
        /// </summary>
        internal bool IsDefault() {
            PublisherStrategy evt = (Application.Current.MainWindow as Advisor)!.m_Event;
            // For watermarks, a null object makes the lifted Count comparison false, so the second
            // test accepts null; otherwise the list must have no entries. A null collage counts as
            // equal.
            if(!(m_StructWrapper == evt.ps.copies && m_ObserverWrapper == ((TaskInvoker)evt).pageRange && serverWrapper == evt.ps.paperSourceForDocument && DictionaryExtensions.Equals(m_ServiceWrapper, evt.ps.trayIdForPages) &&
                _MerchantWrapper == evt.ps.paperSizeID && workerWrapper == evt.ps.scaleMode && _ClassWrapper == evt.ps.zoomPercent && _RuleWrapper == evt.ps.duplexMode && m_StubWrapper == evt.ps.pageOrientation &&
                m_PredicateWrapper == evt.ps.colorMode && m_ValWrapper.IsNullOrEmpty() && _PoolWrapper.IsNullOrEmpty() && _ProducerWrapper == default && (_AccountWrapper?.list.Count <= 0 || _AccountWrapper == default) &&
                (_PrototypeWrapper?.Equals(ref evt.ps.pagesCollage) ?? true))) return false;
            // With no profile set, all other checks have already passed.
            if(issuerWrapper == default) return true;
            Tp_PrinterProfile profile = evt.DefineValue();
            return issuerWrapper.Equals(ref profile);
        }

        /// <summary>
        /// A null list allows every key; otherwise only listed key values pass. With the list
        /// [Copies], MapSingleton writes only "Copies" plus any numbered custom texts.
        /// </summary>
        private static bool CompareSingleton(WriterStrategy.Enum0 key, ref PublisherMethod cfg) => cfg.paramMethod == default || cfg.paramMethod.Contains((int)key);

        /// <summary>
        /// Holds the key filter list that is passed by ref to CompareSingleton.
        /// </summary>
        private struct PublisherMethod {
            public List<int> paramMethod;
        }
    }
}
