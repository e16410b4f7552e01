/*
 * A WPF window implementing ConnectionStatusDic whose members have no effect. ShowAsWizardPage
 * returns null, and the constructor and its one click handler have empty bodies. The static
 * constructor calls BroadcasterStruct.InterruptError once before the type is first used.
 */
using System.Windows;
using System.Windows.Controls;
using Utils;
using PrintConductor.Dictionaries;

namespace PrintConductor.Records
{
	/// <summary>
	/// Interaction logic for ErrorExceptionRecord.xaml
	/// </summary>
	public partial class ErrorExceptionRecord : Window, ConnectionStatusDic
	{
		#region Fields
		/// <summary>
		/// The field code is never assigned and stays null.
		/// </summary>
		private ConnectionStatusDic code=null;
		#endregion Fields
		#region Properties
		#endregion Properties

		#region Ctors
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public ConnectionStatusDic ShowAsWizardPage()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public ErrorExceptionRecord(Window wnd)
		{}
		#endregion Ctors

		#region Event handlers
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ChangeProxy(object sender, RoutedEventArgs wsdl)
		{
		}
        #endregion Event handlers
        static ErrorExceptionRecord()
        {
            // Runs before the first instance exists. An exception here blocks every later
            // construction.
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
	}
}
