/*
 * Builds an ordered list of property-grid entries, where each Add method wraps its arguments in a
 * matching ItemBase subclass and appends it to the end. Every entry carries the same four keys:
 * GroupName, Section, Name and DisplayName. The value-specific fields are filled from the
 * arguments, converting them where needed: colours become Color objects, string lists are joined
 * into one text, and list-box values are mapped to display names. Entries appear in the order the
 * Add methods are called, so callers build a grid by calling them in display order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using Utils;
namespace Utils.Controls
{
	/// <summary>
	/// Since the class derives from List&lt;ItemBase&gt;, callers can also use Add, Insert or
	/// Remove directly, bypassing the typed helpers below.
	/// </summary>
	public class PropertyItemList : List<ItemBase>
	{
		public PropertyItemList() 
		{
		}
		/// <summary>
		/// Returns a new list holding item.Clone() of each entry in the same order, so reordering
		/// or adding to the copy leaves this list unchanged.
		/// </summary>
		public PropertyItemList Clone()
		{
			PropertyItemList cloned = new PropertyItemList();

			foreach (ItemBase item in this)
				cloned.Add(item.Clone());

			return cloned;
		}

		public void AddSeparator(string groupName)
		{
			// A separator row has empty Section and Name and takes its caption from the translated
			// separator resource, so its GroupName is what places it.
			this.Add(new SeparatorItem() { GroupName = groupName, Section = "", Name = "", DisplayName = Tr.t(Resource.SEPARATOR) });
		}
		public void AddBool(string groupName, string section, string name, string displayName, bool value)
		{
			Add(new BoolItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Cond = value });
		}
		public void AddFloat(string groupName, string section, string name, string displayName, decimal value)
		{
			Add(new DecimalItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = value });
		}
		public void AddInt(string groupName, string section, string name, string displayName, int value)
		{
			// The int value is widened to long when stored in a LongItem.
			Add(new LongItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = value });
		}
		public void AddString(string groupName, string section, string name, string displayName, string value)
		{
			Add(new TextItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Text = value });
		}
		/// <summary>
		/// Marks the UpDownItem as integer-only and stores every bound as decimal; a null defValue
		/// stays null rather than becoming zero.
		/// </summary>
		public void AddLongUpDown(string groupName, string section, string name, string displayName, long value, long? defValue, long min, long max, long step, string format = null)
		{
			Add(new UpDownItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Integer = true,
				Value = value,
				DefaultValue = (defValue == null ? (decimal?)null : defValue),
				Min = min,
				Max = max,
				Step = step,
				Format = format ?? Tr.t(Resource.DECIMAL_NUM_81)
			});
		}
		/// <summary>
		/// SelectedText and DefaultText hold enum member names, and DefaultText is "" when
		/// defaultValue is null; unlike AddListBox, no value-to-name mapping is done afterwards.
		/// </summary>
		public void AddEnum<T>(string groupName, string section, string name, string displayName, T selectedValue, T? defaultValue, List<T> values = null) where T : struct, Enum
		{
			ListTextItem item = new ListTextItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = Tr.t(Resource.MESSAGE_RESOURCE_MANAGER),
				SelectedText = selectedValue.ToString(),
				DefaultText = defaultValue?.ToString() ?? ""
			};

			// When values is given, only those members are offered, in the caller's order;
			// otherwise every member of T is listed in declaration order.
			if (values != null)
			{
				foreach (var v in values)
				{
					item.ListNames.Add(v.ToString());
					// ListValues holds the numeric value as text, at the same index as its name,
					// e.g. for enum { A = 0, B = 5 } the names are "A","B" and the values "0","5".
					item.ListValues.Add(((int)(object)v).ToString());
				}
			}
			else
			{
				foreach (var t in Enum.GetValues(typeof(T)))
				{
					item.ListNames.Add(t.ToString());
					item.ListValues.Add(((int)(object)t).ToString());
				}
			}

			Add(item);
		}
		/// <summary>
		/// selectedItems must not be null, since both branches call methods on it; choices may be
		/// null to offer all names of T.
		/// </summary>
		public void AddEnumMultiSelect<T>(string groupName, string section, string name, string displayName, List<T> selectedItems, List<T> choices, string format = null, bool sort = false) where T : Enum
		{
			ListTextMultiSelectItem listTextMultiSelecttItem = new ListTextMultiSelectItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = format,
				ListText = new Dictionary<string, object>(),
				ListSelectedText = new Dictionary<string, object>(),
			};

			// With sort set, the enum lists are ordered by underlying value, while the fallback
			// name list from Enum.GetNames is ordered alphabetically.
			if (sort)
			{
				// The dictionaries are keyed by ToString(), so two entries with the same text
				// collapse into one, and the last one written wins.
				selectedItems.OrderBy(x => x).ToList().ForEach(e => listTextMultiSelecttItem.ListSelectedText[e.ToString()] = e);

				if (choices != null)
					choices.OrderBy(x => x).ToList().ForEach(e => listTextMultiSelecttItem.ListText[e.ToString()] = e);
				else
					Enum.GetNames(typeof(T)).OrderBy(x => x).ToList().ForEach(e => listTextMultiSelecttItem.ListText[e.ToString()] = e);
			}
			else
			{
				selectedItems.ForEach(e => listTextMultiSelecttItem.ListSelectedText[e.ToString()] = e);

				if (choices != null)
					choices.ForEach(e => listTextMultiSelecttItem.ListText[e.ToString()] = e);
				else
					Enum.GetNames(typeof(T)).ToList().ForEach(e => listTextMultiSelecttItem.ListText[e.ToString()] = e);
			}

			Add(listTextMultiSelecttItem);
		}
		// choices Tuple<Name, value>
		public void AddListBox(string groupName, string section, string name, string displayName, int selectedValue, int defaultValue, List<Tuple<string, int>> choices)
		{
			ListTextItem item = new ListTextItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = Tr.t(Resource.MESSAGE_RESOURCE_MANAGER),
				SelectedText = selectedValue.ToString(),
				DefaultText = defaultValue.ToString(),
			};

			// A choice whose name starts with the translated separator text becomes a WPF
			// Separator in ListNames. Its value is still added to ListValues so the two lists stay
			// index-aligned.
			foreach (var t in choices)
			{
				if (t.Item1.StartsWith(Tr.t(Resource.SEPARATOR)))
				{
					item.ListNames.Add(new Separator());
					item.ListValues.Add(t.Item2.ToString());
				}
				else
				{
					item.ListNames.Add(t.Item1);
					item.ListValues.Add(t.Item2.ToString());
				}
			}

			// SelectedText starts as the numeric value as text and is swapped for its display name
			// when found, e.g. choices ("Low",1),("High",2) with selectedValue 2 give "High"; an
			// unmatched value stays as the number text.
			int index = item.ListValues.IndexOf(item.SelectedText);
			if (index != -1)
				item.SelectedText = (string)item.ListNames[index];

			// The default is resolved the same way, so an absent default keeps its number text.
			index = item.ListValues.IndexOf(item.DefaultText);
			if (index != -1)
				item.DefaultText = (string)item.ListNames[index];

			Add(item);
		}
		// choices Tuple<Name, value>
		public void AddListBox(string groupName, string section, string name, string displayName, string value, string defaultValue, List<Tuple<string, string>> choices)
		{
			ListTextItem item = new ListTextItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = Tr.t(Resource.MESSAGE_RESOURCE_MANAGER1),
				SelectedText = value,
				DefaultText = defaultValue
			};

			// Same construction as the int overload, except that values are already strings and
			// the format resource differs.
			foreach (var t in choices)
			{
				if (t.Item1.StartsWith(Tr.t(Resource.SEPARATOR)))
				{
					item.ListNames.Add(new Separator());
					item.ListValues.Add(t.Item2.ToString());
				}
				else
				{
					item.ListNames.Add(t.Item1);
					item.ListValues.Add(t.Item2.ToString());
				}
			}

			// Maps the stored value to its display name by shared index; if the value is missing
			// from choices, the raw string is kept.
			int index = item.ListValues.IndexOf(item.SelectedText);
			if (index != -1)
				item.SelectedText = (string)item.ListNames[index];

			index = item.ListValues.IndexOf(item.DefaultText);
			if (index != -1)
				item.DefaultText = (string)item.ListNames[index];

			Add(item);
		}
		public void AddListBox(string groupName, string section, string name, string displayName, string value, List<string> choices)
		{
			// A null or empty choices list adds no entry at all, so the grid silently omits this
			// property.
			if (choices.IsNullOrEmpty()) return;

			ListTextItem item = new ListTextItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = Tr.t(Resource.MESSAGE_RESOURCE_MANAGER1),
				SelectedText = value,
			};

			// Each choice serves as both name and value, so the later lookups return the same text
			// except at separator positions.
			foreach (var t in choices)
			{
				if (t.StartsWith(Tr.t(Resource.SEPARATOR)))
				{
					item.ListNames.Add(new Separator());
					item.ListValues.Add(t);
				}
				else
				{
					item.ListNames.Add(t);
					item.ListValues.Add(t);
				}
			}

			int index = item.ListValues.IndexOf(item.SelectedText);
			if (index != -1)
				item.SelectedText = (string)item.ListNames[index];

			index = item.ListValues.IndexOf(item.DefaultText);
			if (index != -1)
				item.DefaultText = (string)item.ListNames[index];

			Add(item);
		}
		/// <summary>
		/// showRadioBtn_Defalut only controls whether the item's default radio button is shown or
		/// collapsed.
		/// </summary>
		public void AddPaperSizePicker(string groupName, string section, string name, string displayName, Paper.PD paperSize, Measurement.Unit unit, bool showRadioBtn_Defalut = true)
		{
			Add(new PaperSizeItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, PaperSize = paperSize, Unit = unit, 
				DefaultRbtVisibility = showRadioBtn_Defalut ? Visibility.Visible : Visibility.Collapsed });
		}
		public void AddMarginsPicker(string groupName, string section, string name, string displayName, decimal left, decimal top, decimal right, decimal bottom)
		{
			Add(new MarginItem { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Left = left, Top = top, Right = right, Bottom = bottom });
		}
		public void AddFontPicker(string groupName, string section, string name, string displayName, string fontFamily, decimal fontSize, bool bold, bool italic, bool underline, uint color)
		{
			Add(new FontPickerItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Family = fontFamily,
				Size = fontSize,
				Bold = bold,
				Italic = italic,
				Underline = underline,
				TextColor = new SolidColorBrush(Func.ToColor(color))
			});
		}
		public void AddRecurseSubfoldersPicker(string groupName, string section, string name, string displayName, bool recurseSubfolders, string en_SubfolderExcludeMasks, List<string> subfolderExcludeMasks)
		{
			Add(new RecurseSubfoldersItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				RecurseSubfolders = recurseSubfolders,
				en_SubfolderExcludeMasks = en_SubfolderExcludeMasks,
				SubfolderExcludeMasks = BuildString(subfolderExcludeMasks),
			});
		}
		public void AddPageRangePicker(string groupName, string section, string name, string displayName, string pageRangeText)
		{
			Add(new PageRangeListItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = pageRangeText,
			});
		}
		public void AddPasswordEdit(string groupName, string section, string name, string displayName, string psw)
		{
			Add(new PasswordEditItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Value = psw
			});
		}
		public void AddPasswordListPicker(string groupName, string section, string name, string displayName, List<string> pswList)
		{
			Add(new PasswordStringListItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = BuildString(pswList)
			});
		}
		public void AddTextEditorPicker(string groupName, string section, string name, string displayName, List<string> strList)
		{
			Add(new EditableStringListItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = BuildString(strList)
			});
		}
		public void AddFolderListPicker(string groupName, string section, string name, string displayName, List<string> strList)
		{
			Add(new FolderStringListItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = BuildString(strList)
			});
		}
		/// <summary>
		/// The path-macro function is stored on the item unchanged, for the item to call later.
		/// </summary>
		public void AddFolderPicker(string groupName, string section, string name, string displayName, string folder, Func<string, string> expansPathMacros)
		{
			Add(new FolderEditItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Value = folder,
				ExpandPathMacros = expansPathMacros,
			});
		}
		public void AddColorPicker(string groupName, string section, string name, string displayName, uint color)
		{
			Add(new ColorItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				SelectedColor = Func.ToColor(color)
			});
		}
		public void AddWatermarkPicker(string groupName, string section, string name, string displayName, TaskProcessor.Communicator.Tp_PrintTextWatermark ptw)
		{
			var item = new WatermarkPickerItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName
			};
			// The watermark settings are copied in after the item is created, so
			// InitByCommunicator runs before the item joins the list.
			item.InitByCommunicator(ptw);

			Add(item);
		}
		public void AddListBoxFillPicker<T>(string groupName, string section, string name, string displayName, List<string> selected, List<Tuple<string, T>> choices) { }
		/// <summary>
		/// Nests another PropertyItemList as one entry, together with the IniFile it works with and
		/// the function that makes its title from that file.
		/// </summary>
		public void AddSubGrid(string groupName, string section, string name, string displayName, PropertyItemList subGrid, IniFile result, Func<IniFile, string> makeTitle)
		{
			Add(new PropertyGridListItem
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				SubGrid = subGrid,
				Result = result,
				MakeTitle = makeTitle
			});
		}
		/// <summary>
		/// Joins the strings with the translated CHAR_124 resource between them, e.g. ["a","b","c"]
		/// gives "a", separator, "b", separator, "c". A null or empty list gives "".
		/// </summary>
		string BuildString(in List<string> strList)
		{
			if (strList.IsNullOrEmpty()) return "";

			var sb = new System.Text.StringBuilder();
			bool first = true;
			foreach (var psw in strList)
			{
				// The first flag keeps a separator from being written before the first element or
				// after the last.
				if (!first)
					sb.Append(Tr.t(Resource.CHAR_124));
				first = false;
				sb.Append(psw);
			}

			return sb.ToString();
		}

	}
}
