using System.Collections.Generic;

using Utils;

namespace TaskLauncher
{
    public partial class ConvertFileWrapper
    {
        public partial class Codec
        {
            /// <summary>
            /// The final edit step gets a job INI of its own: the query with the values kept back
            /// in [FileReducingSettings] (page range, multipage mode, password) set back into
            /// [Query], so the helper reading the job sees them at this step only. The edit
            /// operations (EditOper_* sections) go with it and are logged.
            /// </summary>
            private void AddEditOpers()
            {
                var job = cini.Clone();
                foreach (string name in cini.EnumNames("FileReducingSettings") ?? new List<string>())
                    job.SetString("Query", name, cini.GetString("FileReducingSettings", name, ""));
                foreach (string section in cini.EnumSections("EditOper_") ?? new List<string>())
                    mw.log.Details(string.Format("{0}: Helper={1} applies {2}\n", procId, helperId, section));
                cde.jobIniFile = job;
            }
        }
    }
}
