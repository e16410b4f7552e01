/*
 * A SystemValueResolver whose TestInterpreter override accepts every string, null included, by
 * returning true.
 */
using Utils.Records;

namespace PrintConductor.Resolver
{
    internal class IssuerVisitor : SystemValueResolver
    {
        static IssuerVisitor()
        {
            IssuerHelperRecord.RunProperty();
        }

        public override bool TestInterpreter(string def)
        {
            return true;
        }
    }
}
