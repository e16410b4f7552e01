/*
 * A WPF window holding two strings and an AbortableBackgroundWorker field. The constructor fills
 * the strings from CalculateNormalWStruct and then ResolveNormalStruct, and sets m_Pool to null.
 * Its click handler, its DoWork-shaped handler and the two private helpers have empty bodies. The
 * static constructor calls BroadcasterStruct.InterruptError once, before the type is first used.
 */
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using System.Windows.Threading;
using PrintConductor.Properties;

namespace PrintConductor.Tasks
{
	/// <summary>
	/// Interaction logic for RulesFactoryTask.xaml
	/// </summary>
	public partial class RulesFactoryTask : Window
	{
		#region Fields
		private InterpreterMerchantProperty _Comparator = null;
		private string m_Annotation;
		private string m_Service;
		/// <summary>
		/// Starts null and is set to null again by the constructor, so no worker is ever created.
		/// </summary>
		private Utils.AbortableBackgroundWorker m_Pool=null;
		#endregion Fields
		#region Properties
		#endregion Properties

		#region Ctor
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public RulesFactoryTask()
		{
            // Called first, so anything ResolveNormalStruct depends on from it has already run.
            this.m_Annotation = CalculateNormalWStruct();
            this.m_Service = ResolveNormalStruct();
            this.m_Pool = null;
		}
		#endregion Ctor

		#region Event handlers
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void FindStruct(object instance, RoutedEventArgs counter)
		{
		}

        /// <summary>
        /// Has the DoWork event signature but ignores its arguments, so spec.Result and spec.Cancel
        /// stay unchanged.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CheckStruct(object sender, System.ComponentModel.DoWorkEventArgs spec)
		{
		}
		#endregion Event handlers

		#region Implement ICancelable
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ExcludeStruct()
		{
		}

        #endregion Implement ICancelable
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ReflectStruct()
        {
        }
        static RulesFactoryTask()
        {
            // A failure here means no RulesFactoryTask can be constructed afterwards.
            PrintConductor.Serialization.BroadcasterStruct.InterruptError();
        }
    }
}
