/*
 * Translates interface strings through one shared Localization catalog loaded from .mo files in a
 * subfolder beside the executing assembly, and lists the languages those files offer. SetLanguage
 * loads a catalog and switches the current thread's culture and UI culture. The _ and _XAML
 * lookups then read from whatever catalog was last loaded, and return the input unchanged while
 * Enabled is false.
 */
namespace Utils.Localization {
  using System;
  using System.Collections.Generic;
  using System.IO;

  public class T {
    internal static bool Enabled { get; set; } = true;
    static readonly Localization loc = new();

    /// <summary>
    /// Builds (culture code, English name, native name) tuples from .mo file names: a
    /// five-character name such as "pt_br" becomes "pt-BR", a two-character name is kept as is, and
    /// other names, or names CultureInfo rejects, are skipped. "en" is added if absent, and the
    /// list is sorted by tuple order, so by code first.
    /// </summary>
    public static List<Tuple<string, string, string>> GetLanguages(string localizationSubfolder = "Localization") {
      var ll = new List<Tuple<string, string, string>>();

      var exeFolder = LongPath.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);

      foreach(var file in LongDirectory.GetFiles(exeFolder + '\\' + localizationSubfolder, "*.mo")) {
        try {
          var s = LongPath.GetFileNameWithoutExtension(file);
          if(s.Length == 5) {
            s = s.Substring(0, 2).ToLowerInvariant() + '-' + s.Substring(3, 2).ToUpperInvariant();
          } else if(s.Length != 2) {
            continue;
          }
          var c = new System.Globalization.CultureInfo(s);

          ll.Add(new Tuple<string, string, string>(s, c.EnglishName, c.NativeName.CapitalizeFirstLetter()));
        } catch { };
      }

      if(!ll.Exists(x => x.Item1.Equals("en", StringComparison.InvariantCultureIgnoreCase))) {
        ll.Add(new Tuple<string, string, string>("en", "English", "English"));
      }

      ll.Sort();
      return ll;
    }

    public static bool SetLanguage(string lid, string localizationSubfolder = "Localization") {
      try {
        string lid3;
        string lid2;

        // For "pt-BR", lid3 becomes "pt_BR" to name the .mo file, and lid2 keeps "pt-BR" for the
        // culture.
        if(lid.Length == 5) {
          lid2 = lid;
          lid3 = lid.Substring(0, 2).ToLowerInvariant() + '_' + lid.Substring(3, 2).ToUpperInvariant();
        } else if(lid.Length == 2) {
          lid2 = lid.ToLowerInvariant();
          lid3 = lid;
        } else {
          return false;
        }

        var path = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) +
              "\\" + localizationSubfolder + "\\" + lid3 + ".mo";

        // A failed import fails the call only for ids other than "en", so English still switches
        // the culture without a .mo file.
        if(!loc.ImportFrom_MO(path) && lid2 != "en") {
          return false;
        }

        var ci = new System.Globalization.CultureInfo(lid2);
        System.Threading.Thread.CurrentThread.CurrentCulture = ci;
        System.Threading.Thread.CurrentThread.CurrentUICulture = ci;
        return true;
      } catch { }
      return false;
    }

    public static string _(string text, string context = "") {
      if(!Enabled) return text;
      return loc.GetString(text, context);
    }

    /// <summary>
    /// XAML version. You can set context using "|".
    /// </summary>
    /// <param name="text">text to translate, with optional |context part</param>
    /// <returns>localized string</returns>
    public static string _XAML(string text) {
      if(!Enabled) return text;
      // "Save|menu" looks up "Save" in context "menu"; any part after the second is ignored.
      var ctx = text.Split('|');
      if(ctx.Length > 1) return loc.GetString(ctx[0], ctx[1]);
      return loc.GetString(text);
    }
  }
}
