using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor
{
    internal class ProductManager : Utils.Activation
    {
        internal ProductManager(string item, int result_start, int dic_Ptr, bool isvalue2) : base(item, result_start, dic_Ptr, isvalue2)
        {
        }
        
        /// <summary>
        /// For all users without admin rights, relaunches this executable elevated with "-act" and the
        /// key (App.OnStart saves it there), and waits for that process to finish.
        /// </summary>
        public override bool SaveActivationKey(string var1)
        {
            if (forAllUsers && !Win32.IsRunAsAdmin())
            {
                StyledMessageBox.Show(String.Format("You need Admin rights to activate {0}.\nPlease confirm the next dialog window to continue.".@_(), "Print Conductor"), "Warning".@_(), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Warning);
                try
                {
                    Process.Start(new ProcessStartInfo
                    {
                        UseShellExecute = true,
                        FileName = Assembly.GetExecutingAssembly().Location,
                        WorkingDirectory = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                        Arguments = "-act " + var1,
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
            // Already elevated, or the key is the current user's: it is stored in-process.
            return base.SaveActivationKey(var1);
        }
    }
}
