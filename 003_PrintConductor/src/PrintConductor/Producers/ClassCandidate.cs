/*
 * Holds the print options for one item as public fields: tray, paper size, scale, duplex,
 * orientation, colour mode, an int count and two dictionaries. Its methods return null or do
 * nothing, and the static constructor makes one licensing call.
 */
using System.Collections.Generic;
using TaskProcessor.Communicator;
using Utils;

namespace PrintConductor.Producers
{
    public class ClassCandidate {
        public int m_ExpressionCandidate;
        public string m_AttributeCandidate;
        public SourceTrayId statusCandidate;
        /// <summary>
        /// Both dictionaries start as null because the constructor leaves them unset, so callers
        /// must create them before adding entries.
        /// </summary>
        public Dictionary<string, int> _FactoryCandidate;
        public PaperSizeId _TokenCandidate;
        public ScaleMode _IteratorCandidate;
        public int _PoolCandidate;
        public DuplexMode itemCandidate;
        public PageOrientation algoCandidate;
        public PrinterColorMode contextCandidate;
        public string m_GlobalCandidate;
        public Dictionary<int, string> attrCandidate;
        public ClassCandidate() {
        }
        /// <summary>
        /// Returns null for any key, so callers must handle a null IniFile.
        /// </summary>
        public Utils.IniFile QueryWrapper(string def) {
            return null;
        }
        public void RegisterWrapper(string res, Utils.IniFile pol) {
        }
        /// <summary>
        /// Returns null rather than a new ClassCandidate, so callers cannot rely on getting a copy.
        /// </summary>
        internal ClassCandidate RateWrapper() {
            return null;
        }
        /// <summary>
        /// Leaves both this instance and the argument unchanged.
        /// </summary>
        internal void ConnectWrapper(ClassCandidate reference) {
        }
        static ClassCandidate() {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
