/*
 * Reads and writes lists of Mapping entries in an INI file, which uses two layouts. DefineMapping
 * first looks for a section named caller.consumer that holds a Count and one C_n key per entry,
 * parsed by SortMapping and AssetMapping. If that section is absent, it falls back to a flat
 * layout where each entry is a string plus a packed number at consecutive value indexes of one
 * key, parsed by PatchMapping and ChangeMapping. PopMapping writes only the sectioned layout,
 * through PushMapping, so a saved list is later read by the first branch.
 */
using System;
using System.Collections.Generic;

namespace PrintConductor.Classes
{
  public class Mapping : ICloneable
  {
    public Type wrapper;
    public bool m_Strategy;
    public string m_Importer;
    public string interpreter;
    public string singleton;
    public int _Reg;
    public bool _Instance;
    public int _Value;

    /// <summary>
    /// Returns null when the flat-layout entry at value index int_0 is missing or incomplete, and
    /// that null ends DefineMapping's scan.
    /// </summary>
    public static Mapping PatchMapping(Utils.IniFile setup, string connection, string res, int int_0)
    {
      Mapping patchMapping = new Mapping();
      if (!patchMapping.ChangeMapping(setup, connection, res, int_0))
        return null;
      return patchMapping;
    }

    /// <summary>
    /// Returns null when key C_filter_Low is absent, which stops DefineMapping's loop.
    /// </summary>
    public static Mapping SortMapping(Utils.IniFile item, string b, int filter_Low)
    {
      Mapping sortMapping = new Mapping();
      if (!sortMapping.AssetMapping(item, b, filter_Low))
        return null;
      return sortMapping;
    }

    public object Clone()
    {
      return new Mapping()
      {
        wrapper = this.wrapper,
        m_Strategy = this.m_Strategy,
        m_Importer = this.m_Importer,
        interpreter = this.interpreter,
        singleton = this.singleton,
        _Reg = this._Reg,
        _Instance = this._Instance,
        _Value = this._Value
      };
    }

    /// <summary>
    /// Compares all eight fields, with strings compared by value.
    /// </summary>
    public bool VisitMapping(Mapping info)
    {
      return this.wrapper == info.wrapper && this.m_Strategy == info.m_Strategy && (this.m_Importer == info.m_Importer && this.interpreter == info.interpreter) && (this.singleton == info.singleton && this._Reg == info._Reg && this._Instance == info._Instance) && this._Value == info._Value;
    }

    private bool ChangeMapping(Utils.IniFile item, string caller, string dic, int reference2_low)
    {
      this.m_Importer = item.GetString(caller, dic, (string) null, reference2_low);
      if (this.m_Importer == null)
        return false;
      // ulong.MaxValue is the default for a missing value, so it also serves as the failure
      // marker.
      ulong num = item.GetULong(caller, dic, ulong.MaxValue, reference2_low + 1);
      if (num == ulong.MaxValue)
        return false;
      // The flat layout stores no type field, so the type is inferred from the text prefix and
      // CustomInfo never arises here.
      if (this.m_Importer.StartsWith("CustomText("))
        this.wrapper = Mapping.Type.CustomText;
      else
        this.wrapper = Mapping.Type.Regular;
      // Bit 0 holds _Instance, bit 1 m_Strategy, bits 2–17 _Reg and bits 18–33 _Value; for example
      // 262155 = (1<<18)+(2<<2)+3 gives _Value 1, _Reg 2 and both flags true.
      this.m_Strategy = ((long) num >> 1 & 1L) == 1L;
      this._Instance = ((long) num & 1L) == 1L;
      this._Reg = (int) ((long) num >> 2 & (long) ushort.MaxValue);
      this._Value = (int) ((long) num >> 18 & (long) ushort.MaxValue);
      this.interpreter = this.singleton = (string) null;
      return true;
    }

    private bool AssetMapping(Utils.IniFile v, string ivk, int endstate)
    {
      string keyname = string.Format("C_{0}", (object) endstate);
      this.m_Importer = v.GetString(ivk, keyname, (string) null, 0);
      if (this.m_Importer == null)
        return false;
      // Each field sits at its own value index under the same C_n key; missing ones default to
      // flags true, _Reg 20 and _Value 0.
      this.wrapper = (Mapping.Type) v.GetInt(ivk, keyname, 0, 1);
      this.m_Strategy = v.GetBool(ivk, keyname, true, 2);
      this._Instance = v.GetBool(ivk, keyname, true, 3);
      this._Reg = v.GetInt(ivk, keyname, 20, 4);
      this._Value = v.GetInt(ivk, keyname, 0, 5);
      // Index 7 is read only for CustomInfo and index 6 for both custom types, the same indexes
      // PushMapping writes.
      if (this.wrapper == Mapping.Type.CustomInfo)
      {
        this.interpreter = v.GetString(ivk, keyname, "header", 6);
        this.singleton = v.GetString(ivk, keyname, "", 7);
      }
      else if (this.wrapper == Mapping.Type.CustomText)
        this.interpreter = v.GetString(ivk, keyname, "header", 6);
      return true;
    }

    private void PushMapping(Utils.IniFile def, string counter, int control_high)
    {
      string keyname = string.Format("C_{0}", (object) control_high);
      def.SetString(counter, keyname, this.m_Importer, 0);
      def.SetInt(counter, keyname, (int) this.wrapper, 1, (string) null);
      def.SetBool(counter, keyname, this.m_Strategy, 2);
      def.SetBool(counter, keyname, this._Instance, 3);
      def.SetInt(counter, keyname, this._Reg, 4, (string) null);
      def.SetInt(counter, keyname, this._Value, 5, (string) null);
      if (this.wrapper == Mapping.Type.CustomInfo)
      {
        def.SetString(counter, keyname, this.interpreter, 6);
        def.SetString(counter, keyname, this.singleton, 7);
      }
      else
      {
        if (this.wrapper != Mapping.Type.CustomText)
          return;
        def.SetString(counter, keyname, this.interpreter, 6);
      }
    }

    public static List<Mapping> DefineMapping(Utils.IniFile instance, string caller, string consumer, List<Mapping> ident2)
    {
      List<Mapping> mappingList = new List<Mapping>();
      string str = caller + "." + consumer;
      if (instance.SectionExists(str))
      {
        // A missing Count yields -1, so no entries load and the caller's default is returned.
        int num1 = instance.GetInt(str, "Count", -1, 0);
        for (int index = 0; index < num1; ++index)
        {
          // Stops at the first missing C_n, so a gap drops every later entry even if Count is
          // larger.
          Mapping mapping = Mapping.SortMapping(instance, str, index);
          if (mapping != null)
            mappingList.Add(mapping);
          else
            break;
        }
      }
      else
      {
        int num1 = 0;
        Mapping mapping = Mapping.PatchMapping(instance, caller, consumer, num1);
        while (mapping != null)
        {
          mappingList.Add(mapping);
          // Each flat entry uses two value indexes (text, packed number), so entries sit at 0, 2,
          // 4 and so on.
          num1 += 2;
          mapping = Mapping.PatchMapping(instance, caller, consumer, num1);
        }
      }
      // An empty result returns the supplied ident2 list as-is.
      return !Utils.EnumerableExtensions.IsEmpty<Mapping>(mappingList) ? mappingList : ident2;
    }

    public static void PopMapping(Utils.IniFile i, string pol, string template, List<Mapping> cust2)
    {
      // A null list leaves the file untouched, while an empty list still clears the section and
      // writes Count 0.
      if (cust2 == null)
        return;
      pol = pol + "." + template;
      // Removing the section first discards stale C_n keys left by a longer earlier list.
      i.RemoveSection(pol);
      i.SetInt(pol, "Count", cust2.Count, 0, (string) null);
      for (int index = 0; index < cust2.Count; ++index)
        cust2[index].PushMapping(i, pol, index);
    }

    public enum Type
    {
      Regular,
      CustomText,
      CustomInfo,
    }
  }
}
