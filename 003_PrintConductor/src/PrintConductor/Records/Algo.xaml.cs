/*
 * A WPF window implementing ConnectionStatusDic. Its constructor ignores the owner window it
 * receives, and ShowAsWizardPage returns null. AwakeProxy opens the window modally and returns its
 * result. The static constructor calls BroadcasterStruct.InterruptError once, before first use.
 */
using System.Windows;
using System.Windows.Controls;
using Utils;
using PrintConductor.Dictionaries;

namespace PrintConductor.Records
{
	/// <summary>
	/// Interaction logic for Algo.xaml
	/// </summary>
	public partial class Algo : Window, ConnectionStatusDic
	{
		#region Fields
		/// <summary>
		/// Nothing assigns facade, so it stays null.
		/// </summary>
		private ConnectionStatusDic facade=null;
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
		public Algo(Window wnd)
		{}
		#endregion Ctors

		#region Event handlers
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ConcatProxy(object def, RoutedEventArgs asset)
		{
		}
		#endregion Event handlers

        #region WizardWindowBase
        #region Implement Requisite
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool? AwakeProxy()
        {
            // Blocks the caller until the window closes. It returns true or false from
            // DialogResult.
            return this.ShowDialog();
        }
        #endregion Implement Requisite
        #endregion WizardWindowBase

        /// <summary>
        /// A throw here makes every later use of Algo fail with TypeInitializationException.
        /// </summary>
        static Algo()
        {
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
    }
}
