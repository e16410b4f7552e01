/*
 * Configures the installer-side server model with the product name, version 11.0 and an ini file
 * name, and adds a user-agent string, an install hook and an alert wrapper. OnInstallImpl reads a
 * counter from an ini before the base install and, when it is positive, leaves a callback in
 * _FieldModel that writes the same value back.
 */
using System;
using System.Reflection;
using System.Windows;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using Utils;
using Utils.Controls;

namespace PrintConductor.Messages
{
	public class ThreadContainerMessage : ServerModel
	{
		readonly RequestModelVisitor _ProcContainer = Application.Current as RequestModelVisitor;
		
		public ThreadContainerMessage () : base ("Print Conductor", 11, 0, true, "pc-install.ini") { }
		
		public override RC OnInstallImpl (AppLogger task, bool bneeded, bool updatetemp, string instance2, UserResourceShareMode result3, UserResourceShareMode res4, bool key5reguired)
		{
			try {
				SetupAuthentication (res4);
				TagContainer container = new TagContainer (DestroyAuthentication());
				if (container.CountAlgo()) {
					ConsumerContainerDic from = new ConsumerContainerDic();
					// Only a positive count sets the callback; a value of 3, for instance, is
					// later written back as 3 under the same section and key.
					from._HelperBase = container.GetInt ("Interface", "GlobalCounterOk", 0, 0);
					if (from._HelperBase > 0) {
						_FieldModel = from.PatchVal;
					}
				}
			} catch (Exception ex) {
				// Read failures are logged when a logger is given and never stop the base install.
				if (task != null)
					task.Error (ex.ToString());
			}
			return base.OnInstallImpl (task, bneeded, updatetemp, instance2, result3, res4, key5reguired);
		}

		internal override string GetUserAgent()
		{
			// The fifth part is "c" for an admin-type app and "f" otherwise.
			return BaseContainerMessage.PublishAuthentication ("Print Conductor", 11, 0, Func.GetBuildNumberAsShortTimestamp ((Assembly) null),
			                                                   m_ErrorModel.appType == AppType.Admin ? "c" : "f", _ProcContainer.m_RoleComparator.m_ComparatorModel,
			                                                   base.Serial, _ProcContainer._TokenComparator);
		}
		
		public RC PrepareProperty()
		{
			string _IssuerComparator;
			RC initQuery = InstantiateAuthentication (out _IssuerComparator);
			if (initQuery != RC.Success) {
				RichMsgBox.Show (_IssuerComparator, Localization.T._ ("Alert"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Hand, null, RichMsgBox.Flags.None);
			}
			return initQuery;
		}
		
		private sealed class ConsumerContainerDic
		{
			public int _HelperBase;

			internal void PatchVal(IniFile ini)
			{
				ini.SetInt ("Interface", "GlobalCounterOk", this._HelperBase);
			}
		}
	}
}
