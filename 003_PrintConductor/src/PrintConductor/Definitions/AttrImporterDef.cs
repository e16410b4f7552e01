/*
 * Holds the string given at construction in a public field, beside a public boolean flag.
 */
namespace PrintConductor.Definitions
{
    public class AttrImporterDef 
    {
        public string m_ValueStrategy;
        public bool advisorStrategy;
        public AttrImporterDef(string info)
        {
            m_ValueStrategy = info;
        }
    }
}
