/*
 * Three-button window where ResolveCandidate sets DialogResult true and the other two handlers set
 * it false. When the window is shown with ShowDialog, setting DialogResult closes it.
 */
using System.Windows;
using System.Windows.Controls;

namespace Utils.Shared
{
	public partial class MessageResolver : Window
	{
		private PrintConductor.Readers.Info m_ListenerResolver;
		public MessageResolver()
		{
			this.m_ListenerResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;

			this.InitializeComponent();
		}
		private void ResolveCandidate(object param, RoutedEventArgs connection)
		{
			DialogResult = true;
		}
		private void SortCandidate(object res, RoutedEventArgs visitor)
		{
			DialogResult = false;
		}
		private void PublishCandidate(object spec, RoutedEventArgs second)
		{
			DialogResult = false;
			
		}
	}
}
