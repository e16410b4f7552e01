/*
 * An IEqualityComparer for ObjectProxyExpression that treats every pair as equal and hashes every
 * item to 0, so a set or dictionary using it holds at most one key.
 */
using System.Collections.Generic;
using PrintConductor.Expressions;
using Utils.Records;

namespace Utils.Dictionaries
{
    internal class UtilsVisitor : IEqualityComparer<ObjectProxyExpression>
    {
        static UtilsVisitor()
        {
            IssuerHelperRecord.RunProperty();
        }

        public bool Equals(ObjectProxyExpression first, ObjectProxyExpression selection)
        {
            return true;
        }

        public int GetHashCode(ObjectProxyExpression asset)
        {
            return 0;
        }
    }
}
