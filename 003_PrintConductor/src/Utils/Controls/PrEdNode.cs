using System.Collections.Generic;

namespace Utils.Controls
{
    /// <summary>
    /// A page of the PropertyEditorControl's tree: a caption, the settings shown for it and its
    /// sub-pages. The root has no caption and is not shown.
    /// </summary>
    public class PrEdNode
    {
        public string Name { get; }
        public PropertyItemList Items { get; }
        public List<PrEdNode> Children { get; } = new List<PrEdNode>();

        public PrEdNode()
        {
        }

        public PrEdNode(string name, PropertyItemList items)
        {
            Name = name;
            Items = items;
        }

        /// <summary>
        /// Adds a sub-page and returns it.
        /// </summary>
        public PrEdNode Add(string name, PropertyItemList items)
        {
            var node = new PrEdNode(name, items);
            Children.Add(node);
            return node;
        }
    }

    /// <summary>
    /// What a PropertyEditorControl remembers: the page selected (numbered through the tree
    /// top-down, from 0), kept in an INI section under the key "SelectedNode". With an enum type,
    /// a page number that the enum names is written by its name.
    /// </summary>
    public class PrEdSettings
    {
        public const string SelectedNodeKey = "SelectedNode";

        private readonly System.Type enumType;

        /// <summary>
        /// The page selected; -1 for none yet.
        /// </summary>
        public int Selected = -1;

        /// <summary>
        /// The page taken when the INI file names none; -1 leaves the choice to the control.
        /// </summary>
        public int Default { get; set; } = -1;

        public PrEdSettings()
        {
        }

        public PrEdSettings(System.Type enumType)
        {
            this.enumType = enumType;
        }

        public void Get(IniFile ini, string section)
        {
            string value = ini.GetString(section, SelectedNodeKey, null);
            if (int.TryParse(value, out int n))
                Selected = n;
            else if (value != null && enumType != null && System.Enum.IsDefined(enumType, value))
                Selected = System.Convert.ToInt32(System.Enum.Parse(enumType, value));
            else
                Selected = Default;
        }

        public void Set(IniFile ini, string section)
        {
            string name = enumType != null && System.Enum.IsDefined(enumType, Selected) ? System.Enum.GetName(enumType, Selected) : null;
            ini.SetString(section, SelectedNodeKey, name ?? Selected.ToString(System.Globalization.CultureInfo.InvariantCulture));
        }
    }
}
