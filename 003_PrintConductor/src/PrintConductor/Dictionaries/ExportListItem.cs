/*
 * Wraps a single file path string behind the read-write LogFilePath property.
 */
namespace PrintConductor.Dictionaries
{
    public class ExportListItem
    {
        string m_Serializer;

        public string LogFilePath
        {
            get => m_Serializer;
            set => m_Serializer = value;
        }
    }
}
