using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using Utils;
using Utils.Controls;
using PrintConductor.Items;
using Utils.Localization;

namespace PrintConductor.Schemes
{
    internal class InstanceStrategy : ResolverImporter
    {
        internal InstanceStrategy(string item, int result_start, int dic_Ptr, bool isvalue2) : base(item, result_start, dic_Ptr, isvalue2, true)
        {
        }
        
        /// <summary>
        /// Without admin rights, relaunches this executable elevated with "-savekey" and the key,
        /// and waits for that process to finish.
        /// </summary>
        public override bool CollectField(string var1)
        {
            if (m_CandidateImporter && !Win32.IsRunAsAdmin())
            {
                RichMsgBox.Show(String.Format("You need Admin rights to activate {0}.\nPlease confirm the next dialog window to continue.".@_(), "Print Conductor"), "Warning".@_(), RichMsgBox.ButtonKind.OK, MessageBoxImage.Warning);
                try
                {
                    Process.Start(new ProcessStartInfo
                    {
                        UseShellExecute = true,
                        FileName = Assembly.GetExecutingAssembly().Location,
                        WorkingDirectory = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                        Arguments = "-savekey " + var1,
                        Verb = "runas"
                    }).WaitForExit();
                    // True only means the elevated process ran and exited; its own outcome is not
                    // checked.
                    return true;
                }
                catch
                {
                    // Declining the elevation prompt lands here as an exception and reports
                    // failure.
                    return false;
                }
            }
            // Already elevated, or the check is disabled: the key is handled in-process.
            return base.CollectField(var1);
        }
    }
}
