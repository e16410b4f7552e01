using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
    /// <summary>
    /// Settings editor with a tree of pages (PrEdNode) on the left and the selected page's settings
    /// in a PropertyGrid on the right; a page without settings shows HelpText instead.
    /// </summary>
    public class PropertyEditorControl : UserControl
    {
        private readonly TreeView tree = new TreeView { MinWidth = 160 };
        private readonly PropertyGrid grid = new PropertyGrid();
        private readonly TextBlock help = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(8) };
        private readonly List<PrEdNode> nodes = new List<PrEdNode>();
        private PrEdSettings settings;

        /// <summary>
        /// The page selected when the settings name none.
        /// </summary>
        public int DefaultSelectedNode { get; set; }

        public string HelpText
        {
            get { return help.Text; }
            set { help.Text = value; }
        }

        public PropertyEditorControl()
        {
            var layout = new Grid();
            layout.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            layout.ColumnDefinitions.Add(new ColumnDefinition());
            Grid.SetColumn(grid, 1);
            Grid.SetColumn(help, 1);
            layout.Children.Add(tree);
            layout.Children.Add(grid);
            layout.Children.Add(help);
            Content = layout;
            tree.SelectedItemChanged += (s, e) => ShowNode((e.NewValue as TreeViewItem)?.Tag as int?);
            ShowNode(null);
        }

        /// <summary>
        /// Shows the tree under root and selects the page that settings remember.
        /// </summary>
        public void SetRoot(PrEdNode root, PrEdSettings settings)
        {
            this.settings = settings;
            nodes.Clear();
            tree.Items.Clear();
            var items = new List<TreeViewItem>();
            AddNodes(root, tree.Items, items);
            int selected = settings != null && settings.Selected >= 0 ? settings.Selected
                : settings != null && settings.Default >= 0 ? settings.Default : DefaultSelectedNode;
            if (selected >= 0 && selected < items.Count)
            {
                for (var p = items[selected].Parent as TreeViewItem; p != null; p = p.Parent as TreeViewItem)
                    p.IsExpanded = true;
                items[selected].IsSelected = true;
            }
            else
                ShowNode(null);
        }

        private void AddNodes(PrEdNode node, ItemCollection into, List<TreeViewItem> items)
        {
            foreach (PrEdNode child in node.Children)
            {
                var item = new TreeViewItem { Header = child.Name, Tag = nodes.Count };
                nodes.Add(child);
                items.Add(item);
                into.Add(item);
                AddNodes(child, item.Items, items);
            }
        }

        private void ShowNode(int? index)
        {
            PrEdNode node = index.HasValue ? nodes[index.Value] : null;
            bool hasItems = node?.Items != null && node.Items.Count > 0;
            if (hasItems)
                grid.FromList(node.Items);
            grid.Visibility = hasItems ? Visibility.Visible : Visibility.Collapsed;
            help.Visibility = hasItems ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// Writes every page's settings to ini and gives the settings with the page now selected;
        /// false when no tree has been set.
        /// </summary>
        public bool TryGetResult(out PrEdSettings result, IniFile ini)
        {
            result = settings ?? new PrEdSettings();
            if (nodes.Count == 0)
                return false;
            foreach (PrEdNode node in nodes)
                node.Items?.ForEach(item => item.SaveToIni(ini));
            result.Selected = (tree.SelectedItem as TreeViewItem)?.Tag as int? ?? -1;
            return true;
        }
    }
}
