/*
 * A WPF dialog implementing ConnectionStatusDic. Its one working path is StartProxy. It computes a
 * mask from VersionApp.JobAppType and the license's PrinterMask and stores it in
 * ExtractContent.StagesMask. When two flag bits are set it runs SetupProxy, then calls
 * LogMsgUtils.SetNoUnitTestMode and shows the window modally. The other members ignore their
 * arguments, and ShowAsWizardPage returns null.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using Utils;
using PrintConductor;
using PrintConductor.Properties;
using PrintConductor.Records;
using PrintConductor.Exceptions;
using PrintConductor.PrinterDll.Objects;

namespace PrintConductor.Dictionaries
{
	/// <summary>
	/// Interaction logic for RoleStatusDic.xaml
	/// </summary>
	public partial class RoleStatusDic : Window, ConnectionStatusDic
	{
		#region Fields
		private InterpreterMerchantProperty product=null;
		private ConnectionStatusDic _Printer=null;
		#endregion Fields

		#region Ctor
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public ConnectionStatusDic ShowAsWizardPage()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public RoleStatusDic(Window wnd)
		{}
		#endregion Ctor
		#region label 1
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void RestartProxy(object asset, RoutedEventArgs ord)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void SearchProxy(object serial, RoutedEventArgs authentication)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void QueryProxy(object info, RoutedEventArgs exc)
		{
		}

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void AssetProxy(System.Object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
		{
		}
		#endregion label 1
		#region Implement Requisite
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool? StartProxy()
		{
            // Passes VersionApp.JobAppType combined with itself by the + operator, together with
            // License.PrinterMask, to Verify. The result is written to ExtractContent.StagesMask,
            // and the test below reads it back from there.
            ExtractContent.StagesMask = AuthorityTokenProperty.Verify(VersionApp.JobAppType + VersionApp.JobAppType, Properties.License.PrinterMask);
            // Both bits must be present. For example, a mask holding CreateLayerRange but not
            // SendExpirationEvent gives 0 on the second AND, so SetupProxy is skipped. Its bool
            // result is discarded either way.
            if (
                (ExtractContent.StagesMask & AuthorityTokenProperty.CreateLayerRange) != 0 &&
                (ExtractContent.StagesMask & AuthorityTokenProperty.SendExpirationEvent) !=0
                )this.SetupProxy();
            // Runs whether or not SetupProxy ran, and always before the dialog opens.
            LogMsgUtils.SetNoUnitTestMode();
			// ShowDialog blocks until the window closes and returns its DialogResult.
			return this.ShowDialog();
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool SetupProxy()
		{
			return true;
		}

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void InsertProxy(System.Object sender, System.Windows.Controls.TextChangedEventArgs e)
		{
		}
		#endregion Implement Requisite
        static RoleStatusDic()
        {
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
    }
}
