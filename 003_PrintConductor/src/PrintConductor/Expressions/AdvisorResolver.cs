/*
 * Collects one text value in Text_edt and records in creatorResolver whether the user confirmed it
 * (Close) or not (Skip). StartCandidate checks the text and closes the window. CheckCandidate
 * checks it again and copies it into dicResolver, which callers read through ReadCandidate.
 * DefineCandidate opens an RC dialog and fills the text box from its result. QueryCandidate
 * creates that dialog when the window loads, if it does not exist yet.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor.Expressions
{
	public partial class AdvisorResolver : Window
	{
		private PrintConductor.Readers.Info recordResolver;
		private string dicResolver;

		public string ReadCandidate()
		{ return dicResolver; }
		public void MoveCandidate(string var1)
		{ dicResolver = var1; }

		public Utils.RC contextResolver;
		
		public AdvisorResolver.TraceContinuationValues CreateCandidate()
		{
			return creatorResolver;
		}
		private void SetCandidate(TraceContinuationValues item)
		{
			creatorResolver = item;
		}

		/// <summary>
		/// Starts as Skip, the enum's zero value. Only StartCandidate changes it, through its
		/// switch.
		/// </summary>
		private AdvisorResolver.TraceContinuationValues creatorResolver;

		public AdvisorResolver()
		{
			this.recordResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;
			this.InitializeComponent();

			}
		/// <summary>
		/// Always replaces contextResolver with a new RC, so the one QueryCandidate prepared is not
		/// reused. Text_edt changes only when ShowDialog returns 1.
		/// </summary>
		private void DefineCandidate(object res, RoutedEventArgs second)
		{
			this.contextResolver = new Utils.RC { show = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_ListenerHelper, MappingProperty = RecTypes.Property, val = RecFormats.MaxTimeout };
			switch (this.contextResolver.ShowDialog())
			{
				case 1:
				{
						Text_edt.Text = new Destroyer().Validate().m_ValueHelper(this.contextResolver.MappingProperty).CurrencyToken(SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_ListenerHelper);
						break;
				}
			}
		}
		/// <summary>
		/// An m_ErrorHelper dialog type returns true without any text. Otherwise Skip gives false,
		/// and blank or whitespace-only text shows a warning and gives false. Any other text is
		/// stored and gives true.
		/// </summary>
		public System.Nullable<bool> CheckCandidate()
		{
			switch (SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_SchemaHelper)
			{
				case DialogType.m_ErrorHelper:
				{
						return true;
				}
				default:
				{
						if (creatorResolver == TraceContinuationValues.Skip)
						{
							return false;
						}

						if (string.IsNullOrWhiteSpace(this.Text_edt.Text))
						{
							Utils.Shared.WatoToken.m_ValueHelper("noeditTokenThresholdResolver");
							return false;
						}

						dicResolver = this.Text_edt.Text;
						return true;
				}
			}
		}
		private void QueryCandidate(object config, RoutedEventArgs pred)
		{
			Helper.ConnectProperty(this);
			if (contextResolver == null)
			{
				contextResolver = new Utils.RC { show = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_ListenerHelper, MappingProperty = RecTypes.Property, val = RecFormats.MaxTimeout };
				contextResolver.CertifierEvent();
				contextResolver.Owner = this;
			}
		}
		/// <summary>
		/// While creatorResolver is Skip, the window closes with no checks. Otherwise blank text
		/// shows a warning and returns before Close, so the window stays open.
		/// </summary>
		private void StartCandidate(object source, RoutedEventArgs cont)
		{
			if (creatorResolver != TraceContinuationValues.Skip)
			{
				switch (SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_SchemaHelper)
				{
					case DialogType.m_ErrorHelper:
					{
							creatorResolver = TraceContinuationValues.Close;
							break;
					}
					default:
					{
							if (Text_edt == null)
								return;

							if (string.IsNullOrWhiteSpace(this.Text_edt.Text))
							{
								Utils.Shared.WatoToken.m_ValueHelper("noeditTokenThresholdResolver");
								return;
							}

							creatorResolver = TraceContinuationValues.Close;
							break;
					}
				}
			}

			Close();
		}

		/// <summary>
		/// Skip is 0, so it is the value a new field holds before anything is assigned.
		/// </summary>
		public enum TraceContinuationValues
		{
			Skip = 0,
			Close = 1,
		}
	}
}
