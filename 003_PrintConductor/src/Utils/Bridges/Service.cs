/*
 * Internal record of a string, a FileType and three integers; RunProperty is called once before
 * first use.
 */
using System.Runtime.CompilerServices;

namespace Utils.Bridges
{
    internal class Service
    {
        internal string dispatcher;
        internal FileType _Page;
        internal int m_Watcher;
        internal int m_Role;
        internal int m_Model;

        static Service()
        {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
