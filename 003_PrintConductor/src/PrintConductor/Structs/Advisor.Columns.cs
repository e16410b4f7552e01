/*
 * Keeps the file list's GridView columns in step with a list of Mapping records, each holding a
 * column's Uid, width, sort index and sort direction. SetupMapping has to run first: it fills
 * m_Tag once with every column defined on the view, keyed by Uid together with its declared width,
 * and also builds the default layout in creator.m_RulesStrategy. ValidateMapping compares a
 * requested layout with a snapshot of the current columns taken by InstantiateMapping. It rebuilds
 * the view only when the two differ, reusing columns from m_Tag and generating numbered custom
 * text or custom info columns. The saved sort is then replayed through deferred header clicks. The
 * Is…Visible properties report whether a column with a given Uid is present, and their setters
 * show or hide it through OrderMapping.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Utils;
using Utils.Controls;
using PrintConductor.Definitions;
using PrintConductor.Classes;
using PrintConductor.Schemes;
using PrintConductor.Common;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Data;
using System.Windows.Documents;
using PrintConductor.Items;
using PrintConductor.Records;
using System.Windows.Threading;
using TaskProcessor.Communicator;

namespace PrintConductor.Structs
{
	public partial class Advisor : Window, INotifyPropertyChanged
	{
		internal WPFConsole _Authentication;
		internal Window _Model;
		private Point _Role;
		private List<DragAdorner> client;
		private AdornerLayer field;
		private bool system;
		private int record;
		private int m_Configuration;
		private List<ProducerWrapperStructBuilder> _Property;
		private int _Item;
		private DateTime algo;
		private string watcher;
		internal PrinterLoadBalancing _Specification;
		internal Tp_Sublist _Token;
		private bool _Descriptor;
		internal PublisherStrategy m_Event;
		private PublisherStrategy m_Proxy;
		internal TokenStrategy m_Utils;
		/// <summary>
		/// Its m_RulesStrategy holds the default layout that SetupMapping builds and InsertMapping
		/// applies.
		/// </summary>
		internal WriterStrategy creator;
		private DispatcherTimer _Info;
		private int _Setter;
		private volatile FilterStrategySerializer m_Tokenizer;
		private string _Dispatcher;
		internal int m_Reponse;
		internal ProducerStatusSchema broadcaster;
		internal bool _Template;
		internal bool resolver;
		internal bool reader;
		private bool m_Ref;
		private volatile bool m_Registry;
		private volatile bool interceptor;
		private VisitorWrapper m_Dic;
		private VisitorWrapper m_Customer;
		private bool _Code;
		private List<StatisticPrnItem> m_Identifier;
		private List<StatisticPrnItem> _Callback;
		private SinglePrintJob _Expression;
		private bool @base;

		#region Define columns from Tags
		/// <summary>
		/// Falls back to b_Ptr when the rendered width is NaN, infinite or negative, for example on
		/// a column not yet laid out; a finite width of 120.7 is truncated to 120.
		/// </summary>
		int ConcatMapping(GridViewColumn i, int b_Ptr = 100)
		{
			double j = i.ActualWidth;
			if (!double.IsNaN(j) && !double.IsInfinity(j) && j >= 0)
				return (int)j;
			else return b_Ptr;
		}
		internal void SetupMapping()
		{
			// Runs only once, because m_Tag must keep the designer columns and widths even after
			// the view's column collection has been cleared or reordered.
			if (!m_Tag.IsEmpty()) return;
			GridView v = FileList_view.View as GridView;
			foreach (GridViewColumn o in v.Columns)
				m_Tag[((GridViewColumnTagData)((GridViewColumnHeader)o.Header).Tag).Uid] = new Tuple<GridViewColumn, double>(o, o.Width);
			creator.m_RulesStrategy = new List<Mapping>();
			foreach (GridViewColumn o in v.Columns)
			{
				GridViewColumnTagData tag = (GridViewColumnTagData)((GridViewColumnHeader)o.Header).Tag;
				// These optional columns are left out of the default layout, so applying it leaves
				// them hidden.
				if (tag.Uid == "Pages" || tag.Uid == "Attachments" || tag.Uid == "MailDeliveryTime" || tag.Uid.StartsWith("CustomText") || tag.Uid.StartsWith("PagesCollage") || tag.Uid.StartsWith("PrinterProfile"))
					continue;
				creator.m_RulesStrategy.Add(new Mapping()
				{
					m_Strategy = true,
					m_Importer = tag.Uid,
					_Reg = ConcatMapping(o),
					_Instance = tag.Direction == ListSortDirection.Ascending && tag.Direction != null,
					_Value = tag.sortIndex
				});
			}
		}
		/// <summary>
		/// Every column whose header Tag is GridViewColumnTagData becomes one Mapping, in display
		/// order; other columns are skipped.
		/// </summary>
		internal List<Mapping> InstantiateMapping()
		{
			GridView v = FileList_view.View as GridView;
			List<Mapping> columns = new List<Mapping>();
			foreach (GridViewColumn o in v.Columns)
				if (((GridViewColumnHeader)o.Header).Tag is GridViewColumnTagData pt)
				{
					var mapping = new Mapping()
					{
						wrapper = Mapping.Type.Regular,
						m_Strategy = true,
						m_Importer = pt.Uid,
						_Reg = ConcatMapping(o),
						_Instance = pt.Direction == ListSortDirection.Ascending && pt.Direction != null,
						_Value = pt.sortIndex
					};
					// Generated custom columns carry their Mapping in the tag, so its type,
					// caption and singleton text come through the snapshot and can be compared and
					// saved.
					if (pt.data is Mapping existing)
					{
						mapping.wrapper = existing.wrapper;
						mapping.interpreter = existing.interpreter;
						mapping.singleton = existing.singleton;
					}
					columns.Add(mapping);
				}
			return columns;
		}
		/// <summary>
		/// Applies a stored column layout to the view; an empty list, or one that fails the check
		/// below, falls back to the default layout through InsertMapping.
		/// </summary>
		void ValidateMapping(in List<Mapping> columns)
		{
			if (columns.IsNullOrEmpty())
			{
				InsertMapping();
				return;
			}
			// Counts occurrences of the "#", "Status" and "Name" Uids; at least three are needed
			// before the list is accepted.
			int props = 0;
			foreach (Mapping mErute in columns)
			{
				if (mErute.m_Importer == "#" ||
					mErute.m_Importer == "Status" ||
					mErute.m_Importer == "Name"
					)
					props++;
			}
			if (props < 3)
			{
				InsertMapping();
				return;
			}
			var exist = InstantiateMapping();
			// When the snapshot has the same length and VisitMapping matches each pair in order,
			// the view already shows this layout and nothing is rebuilt.
			if (exist.Count == columns.Count)
			{
				int u = 0;
				bool same = true;
				foreach (var col in exist)
				{
					if (!col.VisitMapping(columns[u++]))
					{
						same = false;
						break;
					}
				}
				if (same)
					return;
			}
			// From here the view is emptied and refilled in the order of columns, so that order
			// becomes the display order.
			EnableMapping();
			var view = FileList_view.View as GridView;
			List<Tuple<GridViewColumnHeader, bool>> headers = new List<Tuple<GridViewColumnHeader, bool>>();
			foreach (Mapping mErute in columns)
			{
				GridViewColumn column = null;
				if (m_Tag.ContainsKey(mErute.m_Importer))
				{
					column = m_Tag[mErute.m_Importer].Item1;
					// Any exception from the width setter, such as a rejected value, falls back to
					// a width of 100.
					try { column.Width = mErute._Reg; } catch { column.Width = 100d; }
					view.Columns.Add(column);
				}
				else
				{
					// Uids such as "CustomText(2)" yield index 2 and a new column; if the number
					// does not parse, column stays null and the entry is dropped.
					if (mErute.m_Importer.StartsWith("CustomText("))
					{
						if (int.TryParse(
							mErute.m_Importer.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase)
											 .TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out var index))
						{
							// ReflectMapping and RestartMapping add the new column to the view
							// themselves, so it is not added again here.
							column = ReflectMapping(mErute, index);
						}
					}
					else if (mErute.m_Importer.StartsWith("CustomInfo("))
					{
						if (int.TryParse(
							mErute.m_Importer.TrimStart("CustomInfo(", true, StringComparison.OrdinalIgnoreCase)
											 .TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out var index))
						{
							column = RestartMapping(mErute, index);
						}
					}
					if (column == null)
						continue;
				}
				// Any earlier direction is cleared, and only entries with a positive _Value are
				// queued to have their sort replayed.
				if (!(column.Header is GridViewColumnHeader query))
					continue;
				if (!(query.Tag is GridViewColumnTagData ht))
					continue;
				ht.sortIndex = mErute._Value;
				ht.Direction = null;
				if (mErute._Value <= 0)
					continue;
				headers.Add(new Tuple<GridViewColumnHeader, bool>(query, mErute._Instance));
			}
			if (!headers.IsNullOrEmpty())
			{
				// Orders the queued headers by ascending sortIndex; for example, indexes 2 and 1
				// are clicked in the order 1, then 2.
				headers.Sort((first, second) =>
				{
					int i = ((GridViewColumnTagData)first.Item1.Tag).sortIndex, j = ((GridViewColumnTagData)second.Item1.Tag).sortIndex;
					if (i > j) return 1;
					if (i == j) return 0;
					return -1;
				});
				// Deferred to ContextIdle so the clicks run after the rebuilt columns have been
				// processed. An ascending entry gets two clicks and any other gets one, so the
				// number of clicks carries the stored direction.
				this.Dispatcher.BeginInvoke(new Action(() =>
				{
					foreach (var hdr in headers)
					{
						if (hdr.Item2/*=IsAsc*/)
							this.ColumnHeader_Click(hdr.Item1, null);
						this.ColumnHeader_Click(hdr.Item1, null);
					}
				}), DispatcherPriority.ContextIdle);
			}
		}
		/// <summary>
		/// Pairs the container's mappings with view columns by position, not by Uid. The first
		/// mapping with a positive _Value starts CollectStrategy on the column at the same
		/// position, and the loop stops there or when the columns run out.
		/// </summary>
		void QueryMapping()
		{
			GridView view = FileList_view.View as GridView;
			int g = 0;
			foreach (Mapping mapping in m_Iterator._InvocationStrategy.m_ContainerStrategy)
			{
				if (g >= view.Columns.Count)
				{
					break;
				}
				GridViewColumn column = view.Columns[g++];
				if (mapping._Value > 0)
				{
					CollectStrategy((GridViewColumnHeader)column.Header, mapping._Instance, true);
					break;
				}
			}
		}
		/// <summary>
		/// Builds and adds a custom text column. A null v gets a default Mapping named after
		/// count_varieties with width 100, and that Mapping is stored in the header tag for later
		/// snapshots.
		/// </summary>
		private GridViewColumn ReflectMapping(Mapping v, int count_varieties)
		{
			if (v == null)
			{
				v = new Mapping()
				{
					wrapper = Mapping.Type.CustomText,
					m_Importer = $"CustomText({count_varieties})",
					interpreter = $"Custom text {count_varieties}",
					m_Strategy = true,
					_Reg = 100,
					_Instance = true,
					_Value = 0,
				};
			}
			GridView view = FileList_view.View as GridView;
			FrameworkElementFactory panelFactory = new FrameworkElementFactory(typeof(StackPanel));
			panelFactory.SetValue(StackPanel.OrientationProperty, Orientation.Vertical);
			FrameworkElementFactory textBlockFactory = new FrameworkElementFactory(typeof(TextBlock));
			// Each cell binds to its enclosing ListViewItem, and the ObjectItem converter receives
			// the column index as its parameter.
			textBlockFactory.SetBinding(TextBlock.TextProperty, new Binding()
			{
				Converter = new ObjectItem(),
				ConverterParameter = count_varieties,
				RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor) { AncestorType = typeof(ListViewItem) }
			});
			panelFactory.AppendChild(textBlockFactory);
			GridViewColumn columnNormal = new GridViewColumn()
			{
				Width = v._Reg,
				Header = new GridViewColumnHeader
				{
					Content = v.interpreter,
					Tag = new GridViewColumnTagData()
					{
						Uid = v.m_Importer,
						data = v
					}
				},
				CellTemplate = new DataTemplate()
				{
					DataType = typeof(TextBlock),
					VisualTree = panelFactory
				}
			};
			view.Columns.Add(columnNormal);
			return columnNormal;
		}
		/// <summary>
		/// Works like ReflectMapping for custom info columns, but the default width is 80, the
		/// singleton text is "{printed}" and InterpreterStatusRecord converts the cells.
		/// </summary>
		private GridViewColumn RestartMapping(Mapping setup, int cont)
		{
			if (setup == null)
			{
				setup = new Mapping()
				{
					wrapper = Mapping.Type.CustomInfo,
					m_Importer = $"CustomInfo({cont})",
					interpreter = $"Custom info {cont}",
					singleton = "{printed}",
					m_Strategy = true,
					_Reg = 80,
					_Instance = true,
					_Value = 0,
				};
			}
			GridView view = FileList_view.View as GridView;
			FrameworkElementFactory panelFactory = new FrameworkElementFactory(typeof(StackPanel));
			panelFactory.SetValue(StackPanel.OrientationProperty, Orientation.Vertical);
			FrameworkElementFactory textBlockFactory = new FrameworkElementFactory(typeof(TextBlock));
			textBlockFactory.SetBinding(TextBlock.TextProperty, new Binding()
			{
				Converter = new InterpreterStatusRecord(),
				ConverterParameter = cont,
				RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor) { AncestorType = typeof(ListViewItem) }
			});
			panelFactory.AppendChild(textBlockFactory);
			GridViewColumn columnCustom = new GridViewColumn()
			{
				Width = setup._Reg,
				Header = new GridViewColumnHeader
				{
					Content = setup.interpreter,
					Tag = new GridViewColumnTagData()
					{
						Uid = setup.m_Importer,
						data = setup
					}
				},
				CellTemplate = new DataTemplate()
				{
					DataType = typeof(TextBlock),
					VisualTree = panelFactory
				}
			};
			view.Columns.Add(columnCustom);
			return columnCustom;
		}
		/// <summary>
		/// Renames the first column whose stored Mapping has the same Uid as i, updating both that
		/// Mapping's caption and the visible header; columns without a GridViewColumnHeader, tag
		/// data or Mapping are skipped.
		/// </summary>
		private void ExcludeMapping(Mapping i)
		{
			GridView view = FileList_view.View as GridView;
			foreach (GridViewColumn column in view.Columns)
			{
				if (!(column.Header is GridViewColumnHeader h))
					continue;
				if (!(h.Tag is GridViewColumnTagData t))
					continue;
				if (!(t.data is Mapping q))
					continue;
				if (q.m_Importer == i.m_Importer)
				{
					q.interpreter = i.interpreter;
					h.Content = i.interpreter;
					break;
				}
			}
		}
		#endregion
		#region Actually lookup the column fields
		/// <summary>
		/// Applies the default layout and then raises change notifications so bound visibility
		/// toggles re-read their state. The optional columns are forced hidden.
		/// </summary>
		private void InsertMapping()
		{
			ValidateMapping(in creator.m_RulesStrategy);
			OnPropertyChanged("IsDateColumnVisible");
			OnPropertyChanged("IsTypeColumnVisible");
			OnPropertyChanged("IsSizeColumnVisible");
			OnPropertyChanged("IsPathColumnVisible");
			// OrderMapping would raise "IsMailDeliveryTimeColumnVisible", which does not match
			// this property's name, so the notification is raised here by name.
			IsMailDeliveryTimeVisible = false;
			OnPropertyChanged("IsMailDeliveryTimeVisible");
			// These setters do nothing when the column is already absent, which is why explicit
			// notifications follow.
			IsPagesColumnVisible = false;
			IsAttachmentsColumnVisible = false;
			OnPropertyChanged("IsPagesColumnVisible");
			OnPropertyChanged("IsCopiesColumnVisible");
			OnPropertyChanged("IsPageRangeColumnVisible");
			OnPropertyChanged("IsPaperSourceColumnVisible");
			OnPropertyChanged("IsPaperSizeColumnVisible");
			OnPropertyChanged("IsScaleModeColumnVisible");
			OnPropertyChanged("IsDuplexColumnVisible");
			OnPropertyChanged("IsOrientationColumnVisible");
			OnPropertyChanged("IsColorColumnVisible");
			IsPagesCollageColumnVisible = false;
			IsPrinterProfileColumnVisible = false;
			IsCustomTextColumnVisible = false;
			OnPropertyChanged("IsCustomTextColumnVisible");
		}
		/// <summary>
		/// Calls ViewStrategy before the columns are cleared, and does nothing when the view is not
		/// a GridView.
		/// </summary>
		private void EnableMapping()
		{
			var view = FileList_view.View as GridView;
			if (view != null)
			{
				this.ViewStrategy();
				view.Columns.Clear();
			}
		}
		/// <summary>
		/// Removes the column for CustomText(n), if one is present. Like DeleteMapping and
		/// WriteMapping, it expects every column header to be a GridViewColumnHeader whose Tag is
		/// GridViewColumnTagData.
		/// </summary>
		private void ConnectMapping(int lengthinstance)
		{
			GridView view = FileList_view.View as GridView;
			if (view != null)
			{
				string columnName = string.Format("CustomText({0})", lengthinstance);
				GridViewColumn columnToRemove = null;
				foreach (GridViewColumn column in view.Columns)
				{
					if (((GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag).Uid == columnName)
					{
						columnToRemove = column;
						break;
					}
				}
				if (columnToRemove != null)
					view.Columns.Remove(columnToRemove);
			}
		}
		/// <summary>
		/// Only CustomInfo mappings whose Uid yields a number are removed; for example,
		/// "CustomInfo(3)" removes the column with Uid "CustomInfo(3)".
		/// </summary>
		private void CustomizeMapping(Mapping init)
		{
			if (init.wrapper == Mapping.Type.CustomInfo && int.TryParse(
							init.m_Importer.TrimStart("CustomInfo(", true, StringComparison.OrdinalIgnoreCase)
											 .TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out var index))
				DeleteMapping(index);
		}
		private void DeleteMapping(int init_start)
		{
			GridView view = FileList_view.View as GridView;
			if (view != null)
			{
				string columnName = string.Format("CustomInfo({0})", init_start);
				GridViewColumn columnToRemove = null;
				foreach (GridViewColumn column in view.Columns)
				{
					if (((GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag).Uid == columnName)
					{
						columnToRemove = column;
						break;
					}
				}
				if (columnToRemove != null)
					view.Columns.Remove(columnToRemove);
			}
		}
		/// <summary>
		/// Matches the Uid exactly, so "CustomText" does not match a generated "CustomText(1)"
		/// column.
		/// </summary>
		private bool WriteMapping(string reference)
		{
			if (FileList_view.View == null)
				return false;
			GridView view = FileList_view.View as GridView;
			if (view == null)
				return false;
			return view.Columns.Any(column => ((GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag).Uid == reference);
		}
		private void OrderMapping(string init)
		{
			// Only columns recorded in m_Tag by SetupMapping can be toggled; any other Uid is
			// ignored and no notification is raised.
			if (!m_Tag.ContainsKey(init))
				return;
			GridView view = FileList_view.View as GridView;
			if (WriteMapping(init))
			{
				// hide the column
				GridViewColumn columnToRemove = view.Columns.First(column => ((GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag).Uid == init);
				view.Columns.Remove(columnToRemove);
			}
			else
			{
				// show the column
				m_Tag[init].Item1.Width = m_Tag[init].Item2;
				// A column that is shown again goes to the end of the view with its declared
				// width, not back to its former position.
				view.Columns.Add(m_Tag[init].Item1);
			}
			// The event name is built from the Uid, which matches the property names except
			// IsMailDeliveryTimeVisible.
			OnPropertyChanged("Is" + init + "ColumnVisible");
		}
		public bool IsDateColumnVisible
		{
			get
			{
				return WriteMapping("Date");
			}

			// Toggles only when the requested value differs, so setting the current value changes
			// nothing and raises no event; the other visibility setters work the same way.
			set
			{
				if (value != WriteMapping("Date"))
				{
					OrderMapping("Date");
				}
			}
		}
		public bool IsTypeColumnVisible
		{
			get
			{
				return WriteMapping("Type");
			}

			set
			{
				if (value != WriteMapping("Type"))
				{
					OrderMapping("Type");
				}
			}
		}
		public bool IsSizeColumnVisible
		{
			get
			{
				return WriteMapping("Size");
			}

			set
			{
				if (value != WriteMapping("Size"))
				{
					OrderMapping("Size");
				}
			}
		}
		public bool IsPathColumnVisible
		{
			get
			{
				return WriteMapping("Path");
			}

			set
			{
				if (value != WriteMapping("Path"))
				{
					OrderMapping("Path");
				}
			}
		}
		public bool IsPagesColumnVisible
		{
			get
			{
				return WriteMapping("Pages");
			}

			set
			{
				if (value != WriteMapping("Pages"))
				{
					OrderMapping("Pages");
				}
			}
		}
		public bool IsAttachmentsColumnVisible
		{
			get
			{
				return WriteMapping("Attachments");
			}

			set
			{
				if (value != WriteMapping("Attachments"))
				{
					OrderMapping("Attachments");
				}
			}
		}
		public bool IsMailDeliveryTimeVisible
		{
			get
			{
				return WriteMapping("MailDeliveryTime");
			}

			set
			{
				if (value != WriteMapping("MailDeliveryTime"))
				{
					OrderMapping("MailDeliveryTime");
				}
			}
		}
		public bool IsCopiesColumnVisible
		{
			get
			{
				return WriteMapping("Copies");
			}

			set
			{
				if (value != WriteMapping("Copies"))
				{
					OrderMapping("Copies");
				}
			}
		}
		public bool IsPageRangeColumnVisible
		{
			get
			{
				return WriteMapping("PageRange");
			}

			set
			{
				if (value != WriteMapping("PageRange"))
				{
					OrderMapping("PageRange");
				}
			}
		}
		public bool IsPaperSourceColumnVisible
		{
			get
			{
				return WriteMapping("PaperSource");
			}

			set
			{
				if (value != WriteMapping("PaperSource"))
				{
					OrderMapping("PaperSource");
				}
			}
		}
		public bool IsPaperSizeColumnVisible
		{
			get
			{
				return WriteMapping("PaperSize");
			}

			set
			{
				if (value != WriteMapping("PaperSize"))
				{
					OrderMapping("PaperSize");
				}
			}
		}
		public bool IsScaleModeColumnVisible
		{
			get
			{
				return WriteMapping("ScaleMode");
			}

			set
			{
				if (value != WriteMapping("ScaleMode"))
				{
					OrderMapping("ScaleMode");
				}
			}
		}
		public bool IsDuplexColumnVisible
		{
			get
			{
				return WriteMapping("Duplex");
			}

			set
			{
				if (value != WriteMapping("Duplex"))
				{
					OrderMapping("Duplex");
				}
			}
		}
		public bool IsOrientationColumnVisible
		{
			get
			{
				return WriteMapping("Orientation");
			}

			set
			{
				if (value != WriteMapping("Orientation"))
				{
					OrderMapping("Orientation");
				}
			}
		}
		public bool IsColorColumnVisible
		{
			get
			{
				return WriteMapping("Color");
			}

			set
			{
				if (value != WriteMapping("Color"))
				{
					OrderMapping("Color");
				}
			}
		}
		public bool IsPagesCollageColumnVisible
		{
			get
			{
				return WriteMapping("PagesCollage");
			}

			set
			{
				if (value != WriteMapping("PagesCollage"))
				{
					OrderMapping("PagesCollage");
				}
			}
		}
		public bool IsPrinterProfileColumnVisible
		{
			get
			{
				return WriteMapping("PrinterProfile");
			}

			set
			{
				if (value != WriteMapping("PrinterProfile"))
				{
					OrderMapping("PrinterProfile");
				}
			}
		}
		public bool IsCustomTextColumnVisible
		{
			get
			{
				return WriteMapping("CustomText");
			}

			set
			{
				if (value != WriteMapping("CustomText"))
				{
					OrderMapping("CustomText");
				}
			}
		}
		public bool IsLoadCustomColumnConfigurationEnabled
		{
			get
			{
				// True only when creator exists and its annotationStrategy is not null or empty.
				return creator != null && !creator.annotationStrategy.IsNullOrEmpty();
			}
		}
		#endregion
	}
}
