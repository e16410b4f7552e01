/*
 * Shows and saves the export settings of one ObjectProxyExpression in a WPF window. OrderProxy
 * resets the expression's flag dictionaries, copies them into tuple lists and builds the
 * PropertyItemList that the Pg_pg control shows. RateProxy either loads that list from
 * m_ProfilePath or serializes the cached list. CloneProxy runs on Ok_btn clicks once CallProxy has
 * wired it, writes the list back to the profile path and closes the window with DialogResult true.
 * All of these read and write state held on SmartSchemaSortItem.WidgetReferenceInstance.classimpl,
 * so the order in which they run changes what gets loaded or saved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Shapes;
using PrintConductor;
using PrintConductor.Exporters;
using Utils.Controls;
using Utils.Bridges;
using PrintConductor.Expressions;
using TaskProcessor.Communicator;
using PrintConductor.Readers;



namespace PrintConductor.Exporters
{
	public partial class StructResolver : Window
	{
		private readonly string utilsResolver;
		private ObjectProxyExpression _TokenizerResolver;
		private int decoratorResolver;
		private bool m_RegResolver;
		/// <summary>
		/// Cached list shown in Pg_pg. It stays null until OrderProxy or EnableProxy builds it, and
		/// RateProxy uses that null to choose between loading the list and serializing it.
		/// </summary>
		private PropertyItemList m_SettingsList;
		private readonly PrintConductor.Readers.Info codeResolver;
		private readonly MapSerializerBridge issuerResolver;
		/// <summary>
		/// Taken from the expression's FilePath by whichever of OrderProxy or CloneProxy runs
		/// first, then kept. A later rename in PopCandidate does not change it.
		/// </summary>
		private string m_ProfilePath;

		public StructResolver(ObjectProxyExpression res, bool extractconnection)
		{
			this.codeResolver = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage;

			this._TokenizerResolver = res;

			this.InitializeComponent();
			this.m_RegResolver = true;
		}
		/// <summary>
		/// Turns each key/value pair into a Tuple in the dictionary's enumeration order, for
		/// example {"A":1} becomes [("A",1)]. An empty dictionary gives an empty list.
		/// </summary>
		private static List<Tuple<string, int>> AddProxy(Dictionary<string, int> task)
		{
			var v = task.Select(Symb => new Tuple<string,
			int>(Symb.Key, Symb.Value));
			return v.ToList();
		}
		/// <summary>
		/// Both outputs are new lists built by AddProxy, so adding or removing entries in them
		/// leaves the expression's dictionaries as they were.
		/// </summary>
		internal static void PostProxy(ObjectProxyExpression asset, out List<Tuple<string,
		int>> pol, out List<Tuple<string, int>> res)
		{
			pol = AddProxy(asset.ControlFlag);
			res = AddProxy(asset.MetaControlFlag);
		}

		/// <summary>
		/// Takes both flag sets from the "Off" entry of DatabaseConfigurationFacade.instanceHelper
		/// when that key exists, and from the ApplicationBroker defaults otherwise. It also
		/// replaces m_StackHelper with an empty list.
		/// </summary>
		private void OrderProxy(object res, RoutedEventArgs pol)
		{
			List<Tuple<string, int>> controlFlag;
			List<Tuple<string, int>> MetaControlFlag;
			_TokenizerResolver.m_StackHelper = new List<Tuple<string, int>>();
			_TokenizerResolver.ControlFlag = DatabaseConfigurationFacade.instanceHelper.ContainsKey("Off") ? DatabaseConfigurationFacade.instanceHelper["Off"].ControlFlag : ApplicationBroker.virtualInstance ;
			_TokenizerResolver.MetaControlFlag = DatabaseConfigurationFacade.instanceHelper.ContainsKey("Off") ? DatabaseConfigurationFacade.instanceHelper["Off"].MetaControlFlag : ApplicationBroker.compareItems;

			// The flags are captured after the reset, so the grid is rebuilt from the defaults.
			PostProxy(_TokenizerResolver, out controlFlag, out MetaControlFlag);

			// The chained assignment makes the cached field and the grid hold the same list
			// object, so edits made in the grid are the ones CloneProxy later saves.
			Pg_pg.ContinueCandidate = m_SettingsList = LogoutProxy(this, _TokenizerResolver, utilsResolver, controlFlag, MetaControlFlag);

			if (m_ProfilePath == null) 
				m_ProfilePath = _TokenizerResolver.FilePath;
		}

		/// <summary>
		/// With no coordinator yet, it collects Item2 of each SlaProperty entry and creates the
		/// coordinator only when at least one entry exists. With zero entries the coordinator stays
		/// null, so the next call takes this branch again. Once a coordinator exists, each call
		/// builds a fresh ConfigurationProperty from its m_SanitizationProperty and leaves the
		/// coordinator itself in place.
		/// </summary>
		private void PrepareProxy()
		{
			if(SmartSchemaSortItem.WidgetReferenceInstance.classimpl.coordinator == null)
			{
				Dictionary<string, Tuple<string, object>> l = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage.SlaProperty();
				Dictionary <string, object> d = new Dictionary<string, object>();
				foreach(var de in l)
				{
					
					d.Add(de.Key, de.Value.Item2);

				}

				if (d.Count != 0)
				{
					SmartSchemaSortItem.WidgetReferenceInstance.classimpl.coordinator = new ConfigurationProperty();
					SmartSchemaSortItem.WidgetReferenceInstance.classimpl.ControlProperty();
					SmartSchemaSortItem.WidgetReferenceInstance.classimpl.coordinator.InitProperty(d);
					SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage.MemberProperty(SmartSchemaSortItem.WidgetReferenceInstance.classimpl.coordinator);
				}

			}
			else
			{
				ConfigurationProperty p = new ConfigurationProperty();
				SmartSchemaSortItem.WidgetReferenceInstance.classimpl.ControlProperty();
				p.InitProperty(SmartSchemaSortItem.WidgetReferenceInstance.classimpl.coordinator.m_SanitizationProperty);
				SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage.MemberProperty(p);
			}
		}
		
		/// <summary>
		/// Stores the two given lists themselves, not copies, together with the directory string
		/// and the fixed ExporterHelper._DBR aspect.
		/// </summary>
		internal static PropertyItemList LogoutProxy(StructResolver item, ObjectProxyExpression b, string dir, List <Tuple<string, int>> item2, List<Tuple<string, int>> instance3)
		{
			var v = new PropertyItemList();
			v.m_TrackableHelper = dir; 
			v.aspectHelper = ExporterHelper._DBR;
			v.ControlFlag = item2;
			v.MetaControlFlag = instance3;
			return v;
		}
		/// <summary>
		/// Pg_pg stays disabled while the settings are loaded or serialized and is enabled again
		/// afterwards. With a cached list, the result of ListingHelper goes into the shared
		/// classimpl.utilsResolver.
		/// </summary>
		private void RateProxy(string instance)
		{
			Pg_pg.IsEnabled = false;
			if (m_SettingsList == null)
			{
				Pg_pg.ContinueCandidate = m_SettingsList = EnableProxy(instance, m_ProfilePath);
			}
			else
			{
				SmartSchemaSortItem.WidgetReferenceInstance.classimpl.utilsResolver = RelationProfile.instanceHelper.ListingHelper(m_SettingsList);
			}
			Pg_pg.IsEnabled = true;
		}
		/// <summary>
		/// Sets trigger to 2 before CreateToken runs. CreateToken writes its out value straight
		/// into the shared classimpl.utilsResolver, which is then handed to stage.MemberProperty.
		/// </summary>
		public PropertyItemList EnableProxy(string instance, string reg)
		{
			SmartSchemaSortItem.WidgetReferenceInstance.classimpl.trigger = 2;
			var v = RelationProfile.instanceHelper.CreateToken<ExporterSettingsModel>(reg, out SmartSchemaSortItem.WidgetReferenceInstance.classimpl.utilsResolver);

			SmartSchemaSortItem.WidgetReferenceInstance.classimpl.stage.MemberProperty(SmartSchemaSortItem.WidgetReferenceInstance.classimpl.utilsResolver);

			return v;
		}
		/// <summary>
		/// Saves the list to the window's profile path and then sets the expression's Name to serv.
		/// CloneProxy passes that same path as serv.
		/// </summary>
		private static void ConcatProxy(StructResolver value, Tp_PrinterProfile result, string serv, PropertyItemList first2)
		{
			RelationProfile.instanceHelper.UpdateProxy(value.m_ProfilePath, first2);
			result.Name = serv;
		}
		
		/// <summary>
		/// Order matters here: the path must be set before ConcatProxy saves to it and before
		/// AssignLocked locks it. DialogResult true is set before Close.
		/// </summary>
		private void CloneProxy(object first, RoutedEventArgs cfg)
		{
			BootstrapCreatorHost.structImpl.QueueProperty(_TokenizerResolver.m_DeclarationHelper);
			if (m_ProfilePath == null)
				m_ProfilePath = _TokenizerResolver.FilePath;
			ConcatProxy(this, _TokenizerResolver, m_ProfilePath, m_SettingsList);
			CatalogSortModel.instanceHelper.AssignLocked(m_ProfilePath);
			DialogResult = true;
			Close();
		}
		/// <summary>
		/// Each call adds one more handler, so two calls would save twice for a single click.
		/// </summary>
		private void CallProxy()
		{
			this.Ok_btn.Click += (object track, RoutedEventArgs generator) =>
			{
				CloneProxy(track, generator);
			};
		}

		private void RestartProxy(object reference, RoutedEventArgs reg)
		{
			Back();
		}

		private void ViewProxy(object spec, RoutedEventArgs caller)
		{
			Next();
		}

		private void CompareProxy(object instance, RoutedEventArgs attr)
		{
			Close();
		}
		private void RevertProxy(ObjectProxyExpression def)
		{
		}

		public bool CanMoveBack
		{
			get { return true; }
		}

		public bool CanMoveNext
		{
			get { return true; }
		}

		private void Back()
		{
		}

		private void Next()
		{
		}

		private void CalculateCandidate(object instance, ExecutedRoutedEventArgs ord)
		{

			this.RevertProxy(_TokenizerResolver);
		}
		/// <summary>
		/// The dialog starts with the shared m_ReferenceHelper and the bare file name. After OK,
		/// the name typed in the dialog is used unless the chosen value equals PasswordHelper, in
		/// which case the current FilePath is kept. For example, a FilePath of "C:\x\report.cfg"
		/// gives the title "report Export Settings".
		/// </summary>
		private void PopCandidate(object asset, ExecutedRoutedEventArgs map)
		{

			SystemEnvironmentProducer.FormViewHelper App = new SystemEnvironmentProducer.FormViewHelper { microsoftPrint = SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_ReferenceHelper, SerialCrudHelper = System.IO.Path.GetFileName(_TokenizerResolver.FilePath) };
			if (App.ShowDialog())
			{
				_TokenizerResolver.Update(App.microsoftPrint != StandardChannelDeclaration.MapperSerializer.PasswordHelper ? App.SerialCrudHelper : _TokenizerResolver.FilePath, SmartSchemaSortItem.WidgetReferenceInstance.classimpl.m_ReferenceHelper);
				this.Title = System.IO.Path.GetFileNameWithoutExtension(_TokenizerResolver.FilePath) + " Export Settings";
			}

		}
		/// <summary>
		/// CanMoveBack and CanMoveNext always return true, so both routed commands are always
		/// enabled.
		/// </summary>
		private void InstantiateCandidate(object ident, CanExecuteRoutedEventArgs ord)
		{
			ord.CanExecute = this.CanMoveBack;
		}
		private void SearchCandidate(object def, CanExecuteRoutedEventArgs pol)
		{
			pol.CanExecute = this.CanMoveNext;
		}
		private ObjectProxyExpression ListCandidate(bool isitem)
		{
			var msg = this._TokenizerResolver;

			return msg;

		}

        #region Move to back and next actions
        private void ManageCandidate(object reference, RoutedEventArgs caller)
        {
            Back();
        }

        private void SetupCandidate(object value, RoutedEventArgs pred)
        {
            Next();
        }
		#endregion
	}
}
