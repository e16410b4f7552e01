/*
 * Window whose three click handlers each only close it. None of them sets DialogResult, so a
 * ShowDialog call on this window returns false. At construction it keeps a reference to the shared
 * classimpl.stage.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Drawing.Drawing2D;
using PrintConductor;
using PrintConductor.Expressions;
using TaskProcessor.Communicator;
using System.ServiceProcess;
using Utils.Extensions;
using PrintConductor.Readers;

namespace PrintConductor.Models
{
	public partial class PoolPolicyModel : Window
	{
        private PrintConductor.Readers.Info fieldResolver;
        public PoolPolicyModel()
        {
            this.fieldResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;

            this.InitializeComponent();
        }
        private void RunCandidate(object asset, RoutedEventArgs map)
        {
            this.Close();
        }
        private void PushCandidate(object key, RoutedEventArgs selection)
        {
            this.Close();
        }
        private void SelectCandidate(object config, RoutedEventArgs cfg)
        {
            this.Close();
        }
	}
}
