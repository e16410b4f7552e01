/*
 * Holds a single file path behind LogFilePath, so a list can bind each entry to one file.
 */
using Utils;

namespace PrintConductor.Definitions
{
    public class RequestImporterDef
    {
        private string mapper;

        public string LogFilePath
        {
            get
            {
                return mapper;
            }
            set
            {
                mapper = value;
            }
        }
    }
}
