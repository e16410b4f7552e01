/*
 * Public holder of an ObjectProxyExpression, three strings, an integer, an RC value and a flag,
 * with RunProperty called once before first use.
 */
using PrintConductor.Expressions;
using Utils;

namespace PrintConductor.Factories
{
    public class Broadcaster
    {
        public ObjectProxyExpression _Class;
        public string m_Repository;
        public string worker;
        public string _Publisher;
        public int m_Predicate;
        public RC _Proc;
        public bool attrResolver;

        static Broadcaster()
        {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
