using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
    /// <summary>
    /// Builds macro menus from a macro tree: each entry pairs a caption with either a macro string
    /// or a nested array (a submenu); a null entry is a separator.
    /// </summary>
    public static class ContextMenuMacrosHelper
    {
        /// <summary>
        /// Hands every macro name of the tree (without arguments) to add.
        /// </summary>
        public static void AddMacroNamesTo(Action<string> add, IEnumerable<Tuple<string, object>> macros)
        {
            foreach (var m in macros)
            {
                if (m == null)
                    continue;
                if (m.Item2 is string macro)
                {
                    int p = macro.IndexOf('(');
                    add(p >= 0 ? macro.Substring(0, p) : macro);
                }
                else if (m.Item2 is IEnumerable<Tuple<string, object>> sub)
                    AddMacroNamesTo(add, sub);
            }
        }

        /// <summary>
        /// Adds one menu item per entry; a macro item carries its macro in Tag and calls click.
        /// </summary>
        public static void AddMacrosToContextMenu(ItemCollection items, IEnumerable<Tuple<string, object>> macros, RoutedEventHandler click)
        {
            foreach (var m in macros)
            {
                if (m == null)
                {
                    items.Add(new Separator());
                    continue;
                }
                var mi = new MenuItem { Header = m.Item1 };
                if (m.Item2 is IEnumerable<Tuple<string, object>> sub)
                    AddMacrosToContextMenu(mi.Items, sub, click);
                else
                {
                    mi.Tag = m.Item2 as string;
                    mi.Click += click;
                }
                items.Add(mi);
            }
        }

        /// <summary>
        /// The macro as written in a template, e.g. "SrcFileName" gives "{SrcFileName}".
        /// </summary>
        public static string ReplaceToLocalPattern(string macro)
        {
            return "{" + macro + "}";
        }
    }
}
