/*
 * Plain holder of public fields with no behaviour of its own: a parser, two lists of print
 * statistics items, three strings, a single print job, an integer starting at 0, an RC value and a
 * flag starting as false.
 */
namespace PrintConductor.Structs
{
    public class WorkerWrapperStructBuilder
    {
        public Common.VisitorWrapper _Parser;
        public System.Collections.Generic.List<TaskProcessor.Communicator.StatisticPrnItem> getter;
        public System.Collections.Generic.List<TaskProcessor.Communicator.StatisticPrnItem> exporter = null;

        public string m_Config;
        public string _Queue;
        public string m_Parameter;
        public TaskProcessor.Communicator.SinglePrintJob writer;
        public int m_Map = 0;

        public Utils.RC _Comparator;

        public bool m_Test = false;
    }
}
