/*
 * Overrides the global comparison so that, when m_AdapterModel is set and the process lacks admin
 * rights, the work goes to an elevated copy of the same executable after a warning box; in every
 * other case the base logic runs.
 */
using System;
using System.Windows;
using System.Diagnostics;
using System.Reflection;
using Utils;
using Utils.Controls;
using PrintConductor.Messages;

namespace PrintConductor.Common
{
	internal class ThreadComparator : BaseContainerMessage
	{
		internal ThreadComparator (string def, int attr_max, int pool, bool issecond2) : base (def, attr_max, pool, issecond2, true) { }
		public override bool CompareGlobal (string key)
		{
			if (m_AdapterModel && !Win32.IsRunAsAdmin()) {
				RichMsgBox.Show (string.Format (Localization.T._ ("You need Admin rights to activate {0}.\nPlease confirm the next dialog window to continue."),
				                                "Print Conductor"),
				                 Localization.T._ ("Warning"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Exclamation, null, RichMsgBox.Flags.None);
				try {
					// Relaunches itself with the runas verb and "-savekey" plus the key, then
					// blocks until that process exits; true is returned whatever its exit code,
					// and a launch failure such as a declined elevation prompt falls through to
					// false.
					Process p = Process.Start (new ProcessStartInfo () {
						UseShellExecute = true,
						FileName = Assembly.GetExecutingAssembly ().Location,
						WorkingDirectory = LongPath.GetDirectoryName (Assembly.GetExecutingAssembly().Location),
						Arguments = "-savekey " + key,
						Verb = "runas",
					});
					p.WaitForExit();
					return true;
				} catch { }
			} else {
				return base.CompareGlobal (key);
			}
			return false;
		}
	}
}
