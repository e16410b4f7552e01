/*
 * Holds a public string field and a public bool field; the constructor ignores its argument, so
 * the fields keep their defaults of null and false.
 */
using Utils.Records;

namespace Utils.Containers
{
    public class OrderVisitorContainer
    {
        public string m_ExporterVisitor;
        public bool singletonVisitor;

        static OrderVisitorContainer()
        {
            IssuerHelperRecord.RunProperty();
        }

        public OrderVisitorContainer(string res)
        {
        }
    }
}
