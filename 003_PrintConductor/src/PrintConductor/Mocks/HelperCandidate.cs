/*
 * A plain data holder with public mutable fields. It groups text, counters, timestamps, a nullable
 * date, a ClassCandidate settings object and two enums from ReponseCandidate. The static
 * constructor makes one licensing call before the type is first used.
 */
using System;
using System.Windows;
using PrintConductor.Common;
using SharpCompress.Archive;
using SharpCompress.Common;
using Utils;

namespace PrintConductor.Mocks
{
    public class HelperCandidate 
    {
        public string m_AnnotationCandidate;
        public string messageCandidate;
        public int m_ReaderCandidate;
        public int proccesorCandidate;
        public long _RefCandidate;
        public DateTime m_PolicyCandidate;
        public Utils.RC registryCandidate;
        public int m_ImporterCandidate;
        public DateTime m_ParserCandidate;
        /// <summary>
        /// A reference field left null by the constructor; callers must assign it before use.
        /// </summary>
        public Producers.ClassCandidate _AdapterCandidate;
        public int m_TokenizerCandidate;
        public bool _ManagerCandidate;
        /// <summary>
        /// Unlike the two DateTime fields, which default to DateTime.MinValue, this one can hold
        /// null to mean no value.
        /// </summary>
        public global::System.Nullable<DateTime> modelCandidate;
        /// <summary>
        /// TestsValueAttribute names only Pause = 1, so this field's default of 0 matches no named
        /// member.
        /// </summary>
        public Visitors.ReponseCandidate.TestsValueAttribute m_ConnectionCandidate;
        /// <summary>
        /// Defaults to Waiting, the first Status member, whose value is 0.
        /// </summary>
        public Visitors.ReponseCandidate.Status _ObjectCandidate;
        public HelperCandidate() {
        }
        static HelperCandidate() {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
