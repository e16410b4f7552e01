/*
 * A WPF window built around a list of ClientValComp items held in an ObservableCollection. Each
 * ClientValComp takes two strings from an AppItemInfo. Its Name, Exts, ForeColor and
 * FileIconImagePath getters all return null, whatever it holds. The window constructor creates the
 * empty collection, loads the XAML, sets stub to null and passes one value to ResetProxy. The
 * outer and nested classes each have their own static constructor calling
 * BroadcasterStruct.InterruptError.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using PrintConductor.Strategies;

namespace PrintConductor.Filters
{
	/// <summary>
	/// Interaction logic for Mock.xaml
	/// </summary>
	public partial class Mock : Window
	{
		#region Fields
		private ObservableCollection<ClientValComp> m_Definition;
		private ParameterProducerStrategy stub = null;
		#endregion Fields
		#region Classes
		public class ClientValComp
		{
			#region Fields
            /// <summary>
            /// None of the four fields is read by the properties below.
            /// </summary>
            private bool collectionProxy = false;
            private string m_ComparatorProxy;
            private string m_AnnotationProxy;
            private string serviceProxy;
            #endregion Fields
            #region Properties
			/// <summary>
			/// Returns null, so a binding to Name shows nothing even after the info constructor has
			/// run.
			/// </summary>
			public string Name
			{
				get { return null; }
			}
			public string Exts
			{
				get { return null; }
			}
			public System.Windows.Media.SolidColorBrush ForeColor
			{
				get { return null; }
			}
			public ImageSource FileIconImagePath
			{
				get { return null; }
			}
			#endregion Properties
			#region Ctros
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			public ClientValComp(string name)
			{
			}

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			public ClientValComp(Utils.AppsInfo.AppItemInfo info)
			{
                // Copies parameters_token into m_ComparatorProxy and original_value into
                // m_AnnotationProxy. The other two fields keep their defaults.
                this.m_ComparatorProxy = info.parameters_token;
                this.m_AnnotationProxy = info.original_value;
			}
            #endregion Ctros
            /// <summary>
            /// Runs separately from Mock's static constructor, the first time ClientValComp itself
            /// is used.
            /// </summary>
            static ClientValComp()
            {
                PrintConductor.Serialization.BroadcasterStruct.InterruptError();
            }
		};
		#endregion

		#region Ctros
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Mock()
		{
            // The collection exists before InitializeComponent runs, and it starts empty.
            this.m_Definition = new System.Collections.ObjectModel.ObservableCollection<Filters.Mock.ClientValComp>();
            this.InitializeComponent();
            this.stub = null;
            // The as cast yields null instead of throwing when Authentication.mergeErrorProxy is
            // not a RequestNavigateEventArgs. ResetProxy then receives null.
            this.ResetProxy(this, (Authentication.mergeErrorProxy as System.Windows.Navigation.RequestNavigateEventArgs));
		}
        #endregion Ctros
        
		#region Event handler
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CreateProxy(object merge, RoutedEventArgs counter)
		{
		}
        /// <summary>
        /// Ignores both arguments, so the null that the constructor can pass has no effect.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ResetProxy(object key, System.Windows.Navigation.RequestNavigateEventArgs second)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void ForgotProxy(object def, RoutedEventArgs token)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void VisitProxy(object param, RoutedEventArgs res)
		{
		}
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void CloneProxy(object def, RoutedEventArgs asset)
		{
		}
    #endregion Event handler
		static Mock()
		{
			PrintConductor.Serialization.BroadcasterStruct.InterruptError();
		}
	}
}
