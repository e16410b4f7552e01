/*
 * Builds a one-way display label for folder recursion from two bound values: a bool that chooses
 * the "all" or "current folder" wording, and a newline-separated string of folders that are
 * appended as an exception list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using Utils.Extensions;
using Utils.Helpers;

namespace Utils.Controls {
    public class RecurseSubfoldersConverter : IMultiValueConverter {
        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture) {
            // For any other shape of input it returns UnsetValue, so the binding falls back to its
            // fallback value.
            if ((values.Length == 2) && ( values[0] is bool )) {
                bool   recurse   = (bool)values[0];
                string recurseTo = recurse ? Consts.Str.Label.All : Consts.Str.Label.CurrentFolder;

                if (values[1] is string folders && !folders.IsEmpty()) {
                    // Trim also removes a trailing '\r' from CRLF text, and blank lines are
                    // dropped.
                    List<string> dirs = folders.Split('\n').Select(p => p.Trim()).Where(p => !p.IsNullOrEmpty()).ToList();

                    if ( !dirs.IsNullOrEmpty() ) {
                        recurseTo += Consts.Str.Label.Except;

                        // Each folder is prefixed with the quote string and followed by the
                        // delimiter, so the string ends with delimiter text until the next line
                        // trims it.
                        dirs.ForEach(x => recurseTo += Consts.Str.Shell.DQuotes + x + Consts.Str.Label.SubfolderDelimeter);

                        return recurseTo.RemoveLast(   ).RemoveLast(   );
                    }
                }

                return recurseTo;
            }
            else {
                return DependencyProperty.UnsetValue;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotSupportedException();
        }
    }
}
