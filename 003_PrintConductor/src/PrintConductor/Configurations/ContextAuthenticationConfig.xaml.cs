/*
 * A WPF window that offers a two-value error option, a few private fields and getter- and
 * setter-shaped methods for two strings and that option. No instance method reads or writes the
 * fields. The getters return null or the enum default, and the setters, constructor and event
 * handlers have empty bodies. The only code with an effect is the static constructor, which the
 * runtime runs once before the first instance or static use.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor;
using PrintConductor.Properties;


namespace PrintConductor.Configurations
{
	/// <summary>
	/// Interaction logic for ContextAuthenticationConfig.xaml
	/// </summary>
	public partial class ContextAuthenticationConfig : Window
	{
		#region  Enums
		/// <summary>
		/// Skip and Close are pinned to 0 and 1, so Skip is also what default(ResolveErrorOptions)
		/// and any unassigned field of this type hold.
		/// </summary>
		public enum ResolveErrorOptions
		{
			Skip = 0,
			Close = 1
		}
		#endregion  Enums
		#region Fields
		private InterpreterMerchantProperty _Account=null;
		private System.String _Interpreter="";
		private ResolveErrorOptions dic;
		private System.String reponse;
		#endregion  Fields
		#region Properties
        /// <summary>
        /// NoInlining stops the JIT from folding this method into its callers, so it always runs as
        /// its own call. The same attribute is on every instance method in this class.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
		private System.String OrderStruct()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
		public void DefineStruct(System.String def)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		public ResolveErrorOptions LogoutStruct()
		{
			// Always yields Skip, because Skip is the member declared as 0. The value of dic plays
			// no part.
			return default(ResolveErrorOptions);
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		private void ManageStruct(ResolveErrorOptions eConfig)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		public System.String ConnectStruct()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName]
		public void FlushStruct(System.String def)
		{
		}
		#endregion properties

		#region Ctor
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public ContextAuthenticationConfig()
		{}
		#endregion Ctor

		#region Event handlers
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void DeleteStruct(object def, RoutedEventArgs attr)
		{
		}
        /// <summary>
        /// Returns null without opening the window, so a caller testing for true or false sees
        /// neither.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool? InstantiateStruct()
		{
			return null;
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PatchStruct(object sender, RoutedEventArgs asset)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void PopStruct(object sender, RoutedEventArgs name)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void FillStruct(object config, RoutedEventArgs asset)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void MoveStruct(object email, System.Windows.Controls.TextChangedEventArgs counter)
		{
		}
		#endregion Event handlers
        static ContextAuthenticationConfig()
        {
            // If this call throws, the runtime wraps the exception in TypeInitializationException.
            // Every later use of the type then throws again, so no window of this type can be
            // created.
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
	}
}
