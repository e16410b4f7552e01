/*
 * A WPF window with the same layout as the authentication window. It has a two-value
 * GenerationOptions enum, three private fields, and getter- and setter-shaped methods for a string
 * and the enum. The getters return null or the enum default, and the setters, constructor and
 * handlers leave every field unchanged. The static constructor calls
 * BroadcasterStruct.InterruptError once, before the first instance or static use.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor;
using PrintConductor.Properties;


namespace PrintConductor.Exceptions
{
	/// <summary>
	/// Interaction logic for Attr.xaml
	/// </summary>
	public partial class Attr : Window
	{
		#region  Enums
		/// <summary>
		/// The trailing comma after Close adds no member. The values stay 0 and 1, and Skip is the
		/// default.
		/// </summary>
		public enum GenerationOptions
		{
			Skip = 0,
			Close = 1,
		}
		#endregion  Enums
		#region Fields
		private InterpreterMerchantProperty m_Thread=null;
		private System.String m_Identifier="";
		/// <summary>
		/// No method assigns observer, so it stays at Skip, the enum's zero value.
		/// </summary>
		private Attr.GenerationOptions observer;
		#endregion  Fields
		#region properties
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
		public System.String SetProxy()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public void RevertProxy(System.String value)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		public Attr.GenerationOptions InvokeStruct()
		{
		    // Always Skip, regardless of observer.
		    return default(Attr.GenerationOptions);
		}
        /// <summary>
        /// RemoveStruct is private and ignores eConfig, so observer cannot change through it.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		private void RemoveStruct(Attr.GenerationOptions eConfig)
		{
		}
		#endregion properties

		#region Ctor
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Attr()
		{}
		#endregion Ctor

		#region Event handlers
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PushProxy(object def, RoutedEventArgs desc)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool? UpdateProxy()
		{
			// Returns null without showing the window.
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void AddProxy(object def, RoutedEventArgs vis)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void InitProxy(object def, RoutedEventArgs var)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CountProxy(object def, RoutedEventArgs counter)
		{
		}
		#endregion Event handlers
        static Attr()
        {
            // An exception here surfaces as TypeInitializationException on this and every later
            // attempt to use Attr.
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
	}
}
