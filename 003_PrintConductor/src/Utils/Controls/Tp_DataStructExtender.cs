/*
 * Helpers that build (label, key) lists for choice controls and that add a print object's settings
 * to a PropertyItemList. ToTupleList, GetEncodingItems and GetFontList return tuples in which
 * negative keys mark special entries, such as a default choice. ToTupleList orders its tuples with
 * SpecialFirstComparer so that those special entries come first. Each Set overload appends entries
 * under one group and section, and each entry name starts with the given prefix. The collage
 * overload calls the watermark overload with a longer prefix so that nested entry names stay
 * distinct.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;
using TaskProcessor.Communicator;
using Utils.Localization;

namespace Utils.Controls
{
	public static class Tp_DataStructExtender
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<Tuple<string, int>> ToTupleList(Dictionary<int, string> namesByKey, int? excludedKey)
		{
			List<Tuple<string, int>> v = new List<Tuple<string, int>>();

			foreach (KeyValuePair<int, string> pair in namesByKey)
			{
				// The key given in excludedKey is left out of the list. A null one keeps every entry.
				if (excludedKey.HasValue && pair.Key == excludedKey.Value)
					continue;
				v.Add(new Tuple<string, int>(pair.Value, pair.Key));
			}

			// OrderBy is a stable sort, so non-negative entries with equal text keep the
			// dictionary's enumeration order.
			v = v.OrderBy(x => x, new SpecialFirstComparer()).ToList();

			// Inserts a single "-" entry with key -666 where the block of negative keys ends. For
			// example, keys -1 "Default", 3 "B" and 2 "A" sort to -1, 2, 3, and the "-" goes in at
			// index 1. Nothing is inserted if there is no negative key or no non-negative key
			// after one.
			var afterNegativeKey = false;
			for (int i = 0; i < v.Count; i++)
			{
				if (afterNegativeKey && v[i].Item2 >= 0)
				{
					v.Insert(i, new Tuple<string, int>("-", -666));
					break;
				}
				afterNegativeKey = v[i].Item2 < 0;
			}

			return v;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Set(this Tp_Font f, PropertyItemList lst, string groupName, string section, string entryNamePrefix)
		{
			// Weights above 400, such as 700, reach the picker as bold, while 400 and below do
			// not.
			lst.AddFontPicker(groupName, section, entryNamePrefix + "font", entryNamePrefix + T.@_("font", ""),
				f.family,
				f.size,
				f.weight > 400,
				f.italic,
				f.underline,
				f.color);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Set(this Tp_PagesCollage p, PropertyItemList lst, string groupName, string section, string entryNamePrefix)
		{
			lst.AddBool(groupName, section, entryNamePrefix + "enabled", entryNamePrefix + T.@_("enabled", ""), p.enabled);

			lst.AddSeparator(groupName);
			lst.AddInt(groupName, section, entryNamePrefix + "horPagesOnTheSheet", entryNamePrefix + T.@_("horPagesOnTheSheet", ""), p.horPagesOnTheSheet);
			lst.AddInt(groupName, section, entryNamePrefix + "verPagesOnTheSheet", entryNamePrefix + T.@_("verPagesOnTheSheet", ""), p.verPagesOnTheSheet);

			lst.AddSeparator(groupName);
			lst.AddFloat(groupName, section, entryNamePrefix + "horSpace", entryNamePrefix + T.@_("horSpace", ""), p.horSpace);
			lst.AddFloat(groupName, section, entryNamePrefix + "verSpace", entryNamePrefix + T.@_("verSpace", ""), p.verSpace);

			lst.AddSeparator(groupName);
			lst.AddBool(groupName, section, entryNamePrefix + "drawFrameRect", entryNamePrefix + T.@_("drawFrameRect", ""), p.drawFrameRect);
			lst.AddColorPicker(groupName, section, entryNamePrefix + "frameRectColor", T.@_("frameRectColor", ""), p.frameRectColor);

			lst.AddSeparator(groupName);
			// With the extended prefix, the watermark's entries are named like prefix +
			// "printTextWatermark.enabled".
			p.printTextWatermark.Set(lst, groupName, section, entryNamePrefix + "printTextWatermark.");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Set(this Tp_PrintTextWatermark p, PropertyItemList lst, string groupName, string section, string entryNamePrefix)
		{
			lst.AddBool(groupName, section, entryNamePrefix + "enabled", entryNamePrefix + T.@_("enabled", ""), p.enabled);
			// The picker receives the bare prefix and the whole watermark object rather than
			// single field values.
			lst.AddWatermarkPicker(groupName, section, entryNamePrefix, T.@_("textWatermark", ""), p);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static List<Tuple<string, int>> GetEncodingItems()
		{
			// The keys -1 and -2 come ahead of the encodings, whose keys are their own code page
			// numbers.
			List<Tuple<string, int>> v = new List<Tuple<string, int>>()
			{
				new Tuple<string, int>(T.@_("By default", ""), -1),
				new Tuple<string, int>(T.@_("-", ""), -2)
			};

			foreach (EncodingInfo info in Encoding.GetEncodings())
				v.Add(new Tuple<string, int>($"{info.CodePage} — {info.DisplayName}", info.CodePage));

			return v;
		}

		/// <summary>
		/// The installed font families by name; the key -1 keeps the default font, the others are
		/// the families' places in the name-sorted list.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<Tuple<string, int>> GetFontList()
		{
			List<Tuple<string, int>> v = new List<Tuple<string, int>>()
			{
				new Tuple<string, int>(T.@_("By default", ""), -1)
			};

			// Each key is an index into this array, so a key maps back to a family only by
			// indexing this same Families list again.
			System.Drawing.FontFamily[] families = System.Drawing.FontFamily.Families;
			for (int i = 0; i < families.Length; i++)
				v.Add(new Tuple<string, int>(families[i].Name, i));

			return v;
		}

		/// <summary>
		/// Ordering used by ToTupleList's OrderBy, so that special negative-key entries lead the
		/// list.
		/// </summary>
		sealed class SpecialFirstComparer : IComparer<Tuple<string, int>>
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			public int Compare(Tuple<string, int> a, Tuple<string, int> b)
			{
				// Entries with a negative key rank ahead of all others and compare among themselves
				// by the absolute size of the keys, not by text, so -1 ranks ahead of -2. Pairs of
				// non-negative keys compare by their text.
				if (a.Item2 < 0 && b.Item2 < 0)
					return Math.Abs(a.Item2) - Math.Abs(b.Item2);
				if (a.Item2 < 0)
					return -1;
				if (b.Item2 < 0)
					return 1;
				return a.Item1.CompareTo(b.Item1);
			}
		}
	}
}
