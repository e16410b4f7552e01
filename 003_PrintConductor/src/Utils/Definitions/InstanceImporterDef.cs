/*
 * Runs background work under a busy indicator and closes the window with a result that depends on
 * how the work ended. ReflectCandidate resets the text box and discards any earlier worker. It
 * stops there when m_TemplateResolver is null; otherwise it builds a new
 * AbortableBackgroundWorker, hooks its work and completion events and starts it. The work handler
 * ExcludeCandidate skips MapCandidate when the worker's BufferProperty returns true.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.ComponentModel;

namespace Utils.Definitions
{
	public partial class InstanceImporterDef : Window
	{
		private PrintConductor.Readers.Info m_ConnectionResolver;

		public InstanceImporterDef()
		{
			this.m_ConnectionResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;
			this.InitializeComponent();
		}
	
		String m_TemplateResolver;
		private string registryResolver;
		private AbortableBackgroundWorker _TokenResolver;

		private void ReflectCandidate(object param, RoutedEventArgs caller)
		{
			Text_txt.Text = TextBoxValue.ConstructorValue();
			var val = new List<AbortableBackgroundWorker>();
			new BranchUpdate().ExtensionProperty().EntryPointAssembly().m_ScheduleHelper("ee").WatcherProperty();

			// Clearing the field first means ExcludeCandidate and CancelCandidate only ever see
			// the worker created by this call.
			this._TokenResolver = null;
			if (this.m_TemplateResolver == null)
			{
				Text_txt.Text = TextBoxValue.ConstructorValue();
				return;
			}

			this._TokenResolver = new AbortableBackgroundWorker();

			this._TokenResolver.ErrorProperty = true;
			this._TokenResolver.InitProperty = true;
			this._TokenResolver.PrinterEvent += (object ctor, DoWorkEventArgs cfg) =>
				{
					ExcludeCandidate(val, cfg);
				};
			// The busy indicator is hidden first, whatever the outcome. After an error the message
			// is pushed and the window stays open. Cancellation closes it with false, and success
			// closes it with true.
			this._TokenResolver.RangeEvent += (object sender, RunWorkerCompletedEventArgs e) =>
				{
					BusyIndicator_prg.IsBusy = false;

					if (e.Error != null) // Error occured
					{
                        Messages.Push(e.Error);
                        return;
                    }
					else if (e.Cancelled) // Cancelled
					{
                        DialogResult = false;
                        Close();
                        return;
                    }

					DialogResult = true;
					Close();
				};
			BusyIndicator_prg.IsBusy = true;
			BusyIndicator_prg.BusyContent = "Processing...";
			this._TokenResolver.Run();
		}

		private void ExcludeCandidate(object res, DoWorkEventArgs cfg)
		{
			if (this._TokenResolver.BufferProperty())
				return;


			MapCandidate();

		}

		/// <summary>
		/// Needs the worker that ReflectCandidate creates; before that, or when m_TemplateResolver
		/// was null, the field is null.
		/// </summary>
		private void CancelCandidate()
		{
			this._TokenResolver.ControlProperty();
		}

		private void MapCandidate()
		{
		}
	}
}
