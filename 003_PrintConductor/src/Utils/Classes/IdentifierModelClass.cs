/*
 * A plain data holder with seven public fields, including a strategy reference and an RC value.
 * Its only behavior is a static constructor that calls TestThreadConsumer.ConnectImporter once,
 * before the type is first used.
 */
using System.Windows;
using Utils.Consumers;


namespace Utils.Classes
{
    public class IdentifierModelClass
    {
        #region Fields (7) 

        public PrintConductor.Strategies.TestsConnectionStrategy indexer;

        public string _Merchant;

        public string _Container;

        public string record;

        public int _Specification;

        public RC _Proc;

        public bool processTag;

        #endregion Fields 

        static IdentifierModelClass()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
