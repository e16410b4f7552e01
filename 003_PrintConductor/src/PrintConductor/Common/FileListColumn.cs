/*
 * Describes one column of a file list and moves it to and from an INI file. AddThread reads a
 * column list: it prefers a "section.key" section holding a Count entry and C_0, C_1… keys with up
 * to eight indexed values each, and otherwise falls back to older packed value pairs under
 * section/key. PrepareThread always writes the newer layout and replaces the whole section.
 * ValidateThread and TestThread wrap the private loaders and return null when a column's first
 * value is absent, which AddThread treats as the end of the list.
 */
using System;
using System.Collections.Generic;
using Utils;

namespace PrintConductor.Common;

public class FileListColumn : ICloneable
{
    public enum Type
    {
        Regular = 0,
        CustomText = 1,
        CustomInfo = 2
    }

    public Type _Container;
    public bool _Comparator;
    public string m_Watcher;
    public string @base;
    public string issuer;
    public int _Exception;
    public bool _Algo;
    public int utils;

    /// <summary>
    /// Builds a column from a legacy value pair at index and index+1; null means the pair is absent
    /// or incomplete.
    /// </summary>
    public static FileListColumn ValidateThread(IniFile ini, string section, string key, int index)
    {
        var thread = new FileListColumn();
        if (!thread.LoadLegacy(ini, section, key, index))
        {
            return null;
        }

        return thread;
    }

    public static FileListColumn TestThread(IniFile ini, string section, int index)
    {
        FileListColumn thread = new();
        return (!thread.Load(ini, section, index)) ? null : thread;
    }

    public object Clone()
    {
        return new FileListColumn
        {
            _Container = _Container,
            _Comparator = _Comparator,
            m_Watcher = m_Watcher,
            @base = @base,
            issuer = issuer,
            _Exception = _Exception,
            _Algo = _Algo,
            utils = utils
        };
    }

    /// <summary>
    /// Field-by-field equality across all eight fields, with strings compared by value.
    /// </summary>
    public bool ConcatThread(FileListColumn other)
    {
        return other._Container == _Container && other._Comparator == _Comparator &&
               other.m_Watcher == m_Watcher && other.@base == @base && other.issuer == issuer &&
               other._Exception == _Exception && other._Algo == _Algo &&
               other.utils == utils;
    }

    private bool LoadLegacy(IniFile ini, string section, string key, int index)
    {
        m_Watcher = ini.GetString(section, key, null, index);
        if (m_Watcher == null)
        {
            return false;
        }

        // ulong.MaxValue serves as the missing marker, so a stored value equal to it is also
        // treated as absent.
        var val = ini.GetULong(section, key, ulong.MaxValue, index + 1);
        if (val == ulong.MaxValue)
        {
            return false;
        }

        if (m_Watcher.StartsWith("CustomText("))
        {
            _Container = Type.CustomText;
        }
        else
        {
            _Container = Type.Regular;
        }

        // Packed layout: bit 0 is _Algo, bit 1 is _Comparator, bits 2-17 are _Exception and bits
        // 18-33 are utils. For example 83 (binary 1010011) gives both flags true, _Exception 20
        // and utils 0.
        _Comparator = (val >> 1 & 1) == 1;
        _Algo = (val & 1UL) == 1;
        _Exception = (int)(val >> 2 & 0xFFFF);
        utils = (int) (val >> 18 & 0xFFFF);
        // Legacy data never yields CustomInfo, so no header or issuer text is kept.
        @base = issuer = null;

        return true;
    }

    private bool Load(IniFile ini, string section, int index)
    {
        var text = string.Concat("C_", index);
        m_Watcher = ini.GetString(section, text, null, 0);
        if (m_Watcher == null)
        {
            return false;
        }

        // Missing values fall back to Regular, both flags true, 20 and 0.
        _Container = (Type)ini.GetInt(section, text, 0, 1);
        _Comparator = ini.GetBool(section, text, true, 2);
        _Algo = ini.GetBool(section, text, true, 3);
        _Exception = ini.GetInt(section, text, 20, 4);
        utils = ini.GetInt(section, text, 0, 5);
        // Only the two custom types read values 6 and 7; other columns leave @base and issuer
        // null.
        if (_Container == Type.CustomInfo)
        {
            @base = ini.GetString(section, text, "header", 6);
            issuer = ini.GetString(section, text, "", 7);
        }
        else if (_Container == Type.CustomText)
        {
            @base = ini.GetString(section, text, "header", 6);
        }

        return true;
    }

    private void Save(IniFile ini, string section, int index)
    {
        var text = string.Concat("C_", index);
        ini.SetString(section, text, m_Watcher, 0);
        ini.SetInt(section, text, (int)_Container, 1, null);
        ini.SetBool(section, text, _Comparator, 2);
        ini.SetBool(section, text, _Algo, 3);
        ini.SetInt(section, text, _Exception, 4, null);
        ini.SetInt(section, text, utils, 5, null);
        if (_Container == Type.CustomInfo)
        {
            ini.SetString(section, text, @base, 6);
            ini.SetString(section, text, issuer, 7);
        }
        else if (_Container == Type.CustomText)
        {
            ini.SetString(section, text, @base, 6);
        }
    }

    public static List<FileListColumn> AddThread(IniFile ini, string section, string key, List<FileListColumn> defaultColumns)
    {
        var list = new List<FileListColumn>();
        var columnSection = section + "." + key;
        if (ini.SectionExists(columnSection))
        {
            // A missing Count gives -1, so the loop is skipped and the defaults are returned.
            int count = ini.GetInt(columnSection, "Count", -1, 0);
            for (var i = 0; i < count; i++)
            {
                var column = TestThread(ini, columnSection, i);
                if (column == null)
                {
                    // The first missing C_n stops reading, so entries after a gap are ignored.
                    break;
                }

                list.Add(column);
            }
        }
        else
        {
            // Each legacy column takes two values, hence the step of 2; the loop runs until a pair
            // fails to load.
            for (int num = 0; ; num += 2)
            {
                var val = ValidateThread(ini, section, key, num);
                if (val == null)
                {
                    break;
                }

                list.Add(val);
            }
        }

        // An empty result returns the caller's defaultColumns list itself, not a copy.
        return list.IsEmpty() ? defaultColumns : list;
    }

    public static void PrepareThread(IniFile ini, string section, string key, List<FileListColumn> columns)
    {
        if (columns == null)
        {
            return;
        }

        section = section + "." + key;
        // Clearing the section first drops C_n keys left over from a longer earlier list; the
        // legacy key under section itself is left untouched.
        ini.RemoveSection(section);
        ini.SetInt(section, "Count", columns.Count, 0, null);
        for (int i = 0; i < columns.Count; i++)
        {
            columns[i].Save(ini, section, i);
        }
    }
}
