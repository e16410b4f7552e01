/*
 * A WPF window implementing ConnectionStatusDic, with two private fields, several routed-event
 * handlers and a group of parameterless helper methods. It also has a method taking a
 * CallbackClient.RepositoryProxy. ShowAsWizardPage returns null, and the constructor ignores its
 * owner window. Every other method has an empty body, so calling any of them in any order leaves
 * _Proccesor and m_Page null. The static constructor calls BroadcasterStruct.InterruptError once,
 * before first use.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;
using PrintConductor.Properties;
using PrintConductor.Dictionaries;

namespace PrintConductor.Tasks
{
	/// <summary>
	/// Interaction logic for Param.xaml
	/// </summary>
	public partial class Param : Window, ConnectionStatusDic
	{
		#region Fields
		/// <summary>
		/// Never assigned, so it stays null for the window's lifetime.
		/// </summary>
		private InterpreterMerchantProperty _Proccesor = null;
		private ConnectionStatusDic m_Page = null;
		#endregion Fields

		#region Ctor
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public ConnectionStatusDic ShowAsWizardPage()
		{
			// Returns null rather than this window or m_Page.
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Param(Window wnd)
		{}
		#endregion Ctor

		#region Event handler
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void RateProxy(object authenticate, RoutedEventArgs desc)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PostProxy()
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void WriteProxy(object res, RoutedEventArgs result)
		{
		}

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ReadProxy(object def, RoutedEventArgs desc)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void LoginProxy(object asset, RoutedEventArgs v)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ListProxy()
		{
		}
        /// <summary>
        /// Ignores def, so any string, including null or empty, has the same effect.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void SelectProxy(string def)
		{
		}

        /// <summary>
        /// Ignores port, so passing null does not throw here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void InterruptProxy(PrintConductor.Properties.CallbackClient.RepositoryProxy port)
		{
		}

		#endregion Event

		#region WizardWindowBase
		#region Implement Requisite
        /// <summary>
        /// These three private helpers take no arguments and leave all state unchanged.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CalculateProxy()
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PublishProxy()
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CustomizeProxy()
		{
		}

        #endregion Implement
		#endregion WizardWindowBase
        static Param()
        {
            // If this call throws, every later attempt to use Param raises
            // TypeInitializationException.
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
    }
}
