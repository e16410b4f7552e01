/*
 * A WPF window whose markup is joined in through the partial class and InitializeComponent. The
 * constructor stores the caller's amount and then loads that markup. The static constructor runs
 * three setup calls from Utils and then sets the shared _WatcherResolver to 3, once per process
 * before the window type is first used. The handler-shaped methods take RoutedEventArgs, EventArgs
 * or CancelEventArgs, matching clicks, timer ticks and window closing.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils.Bridges;
using Utils.Records;

namespace PrintConductor.Resolver
{
	public partial class InterpreterValueResolver : Window, INotifyPropertyChanged
	{
		private PropertyChangedEventHandler propertyChangedHandler;

		private int _PageResolver;

		private static int _WatcherResolver;

		private readonly int _RoleResolver;

		private int m_ModelResolver;

		private readonly string m_BroadcasterResolver;

		private readonly DispatcherTimer m_TagResolver;

		private Button _ClassResolver;

		private bool iteratorResolver;

		public event PropertyChangedEventHandler PropertyChanged
		{
			add
			{
			}
			remove
			{
			}
		}

		protected virtual void OnPropertyChanged(string task = null)
		{
		}

		public InterpreterValueResolver(int lastamount)
		{
			// Assigned before InitializeComponent, so the field already holds the caller's value
			// while the markup loads.
			this.m_ModelResolver = lastamount;
			this.InitializeComponent();
		}

		private void ValidateCollection(object info, RoutedEventArgs counter)
		{
		}

		private void InsertCollection(object spec, EventArgs reg)
		{
		}

		private void FlushCollection(object value, RoutedEventArgs cfg)
		{
		}

		private void AssetCollection(object param, RoutedEventArgs counter)
		{
		}

		private void StopCollection(object def, CancelEventArgs counter)
		{
		}

		/// <summary>
		/// Returns 0 for every input.
		/// </summary>
		internal static int CollectCollection(int info_count)
		{
			return 0;
		}

		static InterpreterValueResolver()
		{
			IssuerHelperRecord.RunProperty();
			IssuerHelperRecord.ListProperty();
			CreatorProxy.CompareEvent();
			// Set after the three setup calls, so it is 3 once the static constructor finishes.
			InterpreterValueResolver._WatcherResolver = 3;
		}

		/// <summary>
		/// Its static constructor runs the same three setup calls and then builds the single shared
		/// instance kept in m_RulesSerializer.
		/// </summary>
		[Serializable]
		private sealed class ConfigSerializerBridge
		{
			static ConfigSerializerBridge()
			{
				IssuerHelperRecord.RunProperty();
				IssuerHelperRecord.ListProperty();
				CreatorProxy.CompareEvent();
				InterpreterValueResolver.ConfigSerializerBridge.m_RulesSerializer = new InterpreterValueResolver.ConfigSerializerBridge();
			}

			public ConfigSerializerBridge()
			{
			}

			/// <summary>
			/// Returns true for any button, null included.
			/// </summary>
			internal bool ForgotAttribute(Button child)
			{
				return true;
			}

			public static readonly InterpreterValueResolver.ConfigSerializerBridge m_RulesSerializer;

			/// <summary>
			/// A writable static slot of the same Button-to-bool shape as ForgotAttribute.
			/// </summary>
			public static Func<Button, bool> m_ParameterSerializer;
		}
	}
}
