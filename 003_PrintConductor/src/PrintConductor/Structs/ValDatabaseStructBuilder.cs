/*
 * A plain holder of five internal fields (a string, a Utils.FileType and three integers) with no
 * methods. Its static constructor calls TestThreadConsumer.ConnectImporter once, before the type
 * is first used.
 */
using System.Windows;
using Utils;
using Utils.Consumers;

namespace PrintConductor.Structs
{
    internal class ValDatabaseStructBuilder
    {
        #region Fields (5) 

        internal string m_Composer;

        internal Utils.FileType m_Dispatcher;

        internal int state;

        internal int m_Algo;

        internal int m_Reader;

        #endregion Fields 

        #region Constructors (1) 


        static ValDatabaseStructBuilder()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }

        #endregion Constructors 
    }
}
