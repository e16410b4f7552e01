/*
 * A WPF window that takes an InfoBridgeStruct and a flag in its constructor. The constructor keeps
 * neither, so _Info, m_Record and m_Filter all stay null. Its four click handlers have empty
 * bodies. The static constructor calls BroadcasterStruct.InterruptError once, before the type is
 * first used.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Utils.Controls;
using PrintConductor.Structs;
using PrintConductor.Properties;


namespace PrintConductor.Schemes
{
	/// <summary>
	/// Interaction logic for MockParameterSchema.xaml
	/// </summary>
	public partial class MockParameterSchema : Window
	{
		#region Structures

		#endregion Structures
		#region Fields
		private Utils.Controls.PropertyItemList m_Record=null;
		/// <summary>
		/// Stays null, since the constructor does not store its info argument here.
		/// </summary>
		private InfoBridgeStruct _Info =null;
		private InterpreterMerchantProperty m_Filter=null;
		#endregion Fields

        /// <summary>
        /// Both info and isIvk are ignored. Passing null or either flag value gives the same
        /// window.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public MockParameterSchema(InfoBridgeStruct info, bool isIvk)
		{
		}

		#region Event handler
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CancelStruct(object rec, RoutedEventArgs counter)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void RunStruct(object sender, RoutedEventArgs authenticate)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PrepareStruct(object key, RoutedEventArgs counter)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void VerifyStruct(object def, RoutedEventArgs serial)
		{
		}
		#endregion Event handler
        /// <summary>
        /// A failure here shows up as TypeInitializationException at every later
        /// MockParameterSchema creation.
        /// </summary>
        static MockParameterSchema()
        {
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
	}
}
